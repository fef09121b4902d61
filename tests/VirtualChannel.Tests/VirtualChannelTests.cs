/*
 * Exercises the vchannel WCF binding end to end, with a FarEnd or a VChannelClient.exe process
 * standing in for the other side. It covers duplex send and receive, the componentRequest
 * envelope, long messages, request-reply, the input listener and the COM proxy's MdR route. Most
 * tests build their messages with Request, which adds the integra headers and a fresh MessageId
 * that replies are matched against.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.ServiceModel;
using System.ServiceModel.Channels;
using System.Web;
using System.Xml;
using System.Xml.Linq;
using valvivex.Integra.Connector;
using valvivex.Integra.Connector.Context;
using valvivex.ServiceModel.Channels.VirtualChannel;
using Xunit;

namespace VirtualChannel.Tests
{
    // The Wtsapi32 stand-in reads its port from the process environment, so these run one by one.
    [CollectionDefinition("vchannel")]
    public class VChannelCollection { }

    /// <summary>
    /// Joining this collection keeps these tests from running in parallel with each other, since
    /// each FarEnd rewrites VCHANNEL_STUB_PORT.
    /// </summary>
    [Collection("vchannel")]
    public class VirtualChannelTests
    {
        private const string ProgId = "valvivex.IntegraSISS.Connector.MdRDispatcher";
        private static readonly EndpointAddress Address = new EndpointAddress("vchannel://localhost/MDRVCH");

        private static VirtualChannelBinding Binding()
        {
            // ProgId and Release are the values the envelope tests expect back as the progID and
            // release attributes of header/component.
            return new VirtualChannelBinding { MessageVersion = MessageVersion.Soap12WSAddressing10, ProgId = ProgId, Release = "false" };
        }

        private static Message Request(string action, string body = null)
        {
            var message = body == null
                ? Message.CreateMessage(MessageVersion.Soap12WSAddressing10, "sendandwaitaction")
                : Message.CreateMessage(MessageVersion.Soap12WSAddressing10, "sendandwaitaction", body);
            // The three integra headers use an empty namespace, the same one the tests use to read
            // them back.
            message.Headers.Add(MessageHeader.CreateHeader("integraAction", "", action));
            message.Headers.Add(MessageHeader.CreateHeader("integraMethod", "", "SendActionAndWaitResponse"));
            message.Headers.Add(MessageHeader.CreateHeader("integraEndpoint", "", "net.tcp://127.0.0.1:1/IntegraSISS/test/ABCMdR"));
            // A fresh id per message: the duplex test matches it to the reply's RelatesTo, and the
            // echo test to the reply's MessageId.
            message.Headers.MessageId = new UniqueId(Guid.NewGuid());
            return message;
        }

        private static IDuplexChannel OpenDuplex()
        {
            // Factory and channel are each opened before use, since WCF communication objects
            // reject calls while still in the Created state.
            var factory = Binding().BuildChannelFactory<IDuplexChannel>();
            factory.Open();
            var channel = factory.CreateChannel(Address);
            channel.Open();
            return channel;
        }

        // The far end echoes the envelope it got, as if the component had answered with it.
        private static string Echo(string envelope)
        {
            // The envelope reaches FarEnd with a trailing space (asserted in the envelope test);
            // trimming it sends back the envelope text without that space.
            return envelope.TrimEnd();
        }

        [Fact]
        public void Duplex_SendsToTheMdrDispatcherAndReceivesItsReply()
        {
            var farEnd = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "VChannelClient.exe");
            int port;
            // Opening and disposing a FarEnd yields a port that was free a moment ago, and
            // disposing stops the listener so the add-in process can use that port.
            using (var free = new FarEnd()) port = free.Port; // a free port for the add-in stand-in
            Environment.SetEnvironmentVariable("VCHANNEL_STUB_PORT", port.ToString());
            using (var addIn = Process.Start(new ProcessStartInfo("mono", "\"" + farEnd + "\" " + port) { UseShellExecute = false, RedirectStandardOutput = true }))
            {
                try
                {
                    // Blocks until the add-in process has printed two lines, and only then opens
                    // the channel.
                    addIn.StandardOutput.ReadLine();
                    addIn.StandardOutput.ReadLine();
                    var channel = OpenDuplex();
                    var request = Request("App/StopHost");
                    channel.Send(request);
                    var reply = channel.Receive(TimeSpan.FromSeconds(20));
                    // The answer is expected as a separate message with action
                    // onsendandwaitactionreply, tied to the request by RelatesTo and carrying true
                    // as its body.
                    Assert.Equal("onsendandwaitactionreply", reply.Headers.Action);
                    Assert.Equal(request.Headers.MessageId, reply.Headers.RelatesTo);
                    Assert.True(reply.GetBody<bool>());
                    channel.Close();
                }
                finally
                {
                    // Killed in finally so a failed assertion does not leave the mono process
                    // running.
                    addIn.Kill();
                }
            }
        }

        [Fact]
        public void Envelope_CarriesProgIdReleaseAndTheMessage_AndComesBackAsTheSameMessage()
        {
            using (var farEnd = new FarEnd(Echo))
            {
                var channel = OpenDuplex();
                var request = Request("App/Echo", "dati");
                channel.Send(request);
                var reply = channel.Receive(TimeSpan.FromSeconds(20));

                // Single also asserts that exactly one message arrived.
                var envelope = XElement.Parse(farEnd.Received.Single());
                Assert.EndsWith(" ", farEnd.Received.Single());
                Assert.Equal("componentRequest", envelope.Name.LocalName);
                Assert.Equal(ProgId, (string)envelope.Element("header").Element("component").Attribute("progID"));
                Assert.Equal("false", (string)envelope.Element("header").Element("component").Attribute("release"));
                // Echo returns the same SOAP message, so the reply keeps the request's MessageId,
                // headers and body.
                Assert.Equal(request.Headers.MessageId, reply.Headers.MessageId);
                Assert.Equal("App/Echo", reply.Headers.GetHeader<string>("integraAction", ""));
                Assert.Equal("dati", reply.GetBody<string>());
                channel.Close();
            }
        }

        [Fact]
        public void Chunks_OfALongMessage_AreJoinedAgain()
        {
            var text = new string('x', 5000); // > 1600 bytes: first, middle and last chunks
            using (var farEnd = new FarEnd(Echo))
            {
                var channel = OpenDuplex();
                channel.Send(Request("App/Echo", text));
                // Echo sends back exactly what FarEnd received, so equality shows the long body
                // came through whole in both directions.
                Assert.Equal(text, channel.Receive(TimeSpan.FromSeconds(20)).GetBody<string>());
                channel.Close();
            }
        }

        [Fact]
        public void Request_SendsTheEnvelopeAndWaitsForTheAnswer()
        {
            using (var farEnd = new FarEnd(Echo))
            {
                var factory = Binding().BuildChannelFactory<IRequestChannel>();
                factory.Open();
                var channel = factory.CreateChannel(Address);
                channel.Open();
                var watch = Stopwatch.StartNew();
                // The elapsed-time check shows the answer arrived before the 20 s timeout ran out.
                channel.Request(Request("App/Echo", "dati"), TimeSpan.FromSeconds(20));
                Assert.True(watch.Elapsed < TimeSpan.FromSeconds(20));
                // The SOAP message sits HTML-encoded inside the envelope, so it is decoded before
                // looking for the action.
                Assert.Contains("App/Echo", HttpUtility.HtmlDecode(farEnd.Received.Single()));
                channel.Close();
            }
        }

        [Fact]
        public void Listener_ReceivesWhatArrivesOnTheChannel()
        {
            var message = Request("App/FromClient", "dal client");
            // Built the way the listener test expects the component to send it: the SOAP text
            // HTML-encoded inside a componentRequest body.
            var envelope = "<componentRequest><body>" + HttpUtility.HtmlEncode(message.ToString()) + "</body></componentRequest>";
            // FarEnd pushes the envelope as soon as the channel connects, without waiting for a
            // request.
            using (new FarEnd(sendOnConnect: envelope))
            {
                var listener = Binding().BuildChannelListener<IInputChannel>();
                listener.Open();
                var channel = listener.AcceptChannel();
                channel.Open();
                var received = channel.Receive(TimeSpan.FromSeconds(20));
                Assert.Equal("App/FromClient", received.Headers.GetHeader<string>("integraAction", ""));
                Assert.Equal("dal client", received.GetBody<string>());
                channel.Close();
            }
        }

        // MdR through the COM proxy: SendHelper picks the channel; the endpoint the agent builds
        // travels in the integraEndpoint header. On Mono the duplex Close then ends in INTBASE_00001
        // after 60 s (see README), after the far end got the message.
        [Fact]
        public void MdrProxy_SendsTheEndpointBuiltFromProjectUserAndAppCode()
        {
            using (var farEnd = new FarEnd())
            {
                // Switches the shared connector context to the MdR route before the proxy call.
                ConnectorContext.Current.IsMdR = true;
                // Record.Exception absorbs the failure on Close described above, so the test goes
                // on to check what FarEnd received.
                Record.Exception(() => new IntegraSISSCOMProxy().StopHost("abc"));
                var envelope = XElement.Parse(farEnd.Received.Single());
                Assert.Equal(ProgId, (string)envelope.Element("header").Element("component").Attribute("progID"));
                // The body holds the HTML-encoded SOAP message; decoding its first node gives text
                // that Message.CreateMessage can read back, with 4096 as the header size limit.
                var body = HttpUtility.HtmlDecode(envelope.Element("body").FirstNode.ToString());
                var message = Message.CreateMessage(XmlReader.Create(new StringReader(body)), 4096, MessageVersion.Soap12WSAddressing10);
                // Built from the user name and the code passed to StopHost: abc becomes ABCMdR.
                // The same value is expected both in the header and as the body.
                var endpoint = "net.pipe://localhost/IntegraSISS/" + Environment.UserName + "/ABCMdR";
                Assert.Equal("App/StopHost", message.Headers.GetHeader<string>("integraAction", ""));
                Assert.Equal(endpoint, message.Headers.GetHeader<string>("integraEndpoint", ""));
                Assert.Equal(endpoint, message.GetBody<string>());
            }
        }
    }
}
