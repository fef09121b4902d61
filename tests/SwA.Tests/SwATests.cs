/*
 * Runs WCF services over the SOAP-with-attachments binding on loopback HTTP. A byte array
 * parameter marked with AttachmentRef must reach the service as a MIME part of the declared
 * content type, and the service finds the received parts in its incoming message properties. Other
 * tests load the binding from configuration, and check that a host refuses to open when an
 * attachment parameter is not a byte array or declares no content type.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.ServiceModel;
using System.Text;
using valvivex.ServiceModel.SwA;
using valvivex.ServiceModel.SwA.Exceptions;
using Xunit;

namespace SwA.Tests
{
    [ServiceContract]
    public interface IDocumentService
    {
        [OperationContract, SwAEncodingBehavior]
        string Store(string name, [AttachmentRef(ContentType = "application/pdf")] byte[] document);
    }

    public class DocumentService : IDocumentService
    {
        public string Store(string name, byte[] document)
        {
            // The received parts are stored under AttachmentProperty as a list of AttachmentInfo.
            // The reply echoes the name, the parameter's bytes and each part as type:content, so
            // the client can check that both views reach the service.
            var parts = (List<AttachmentInfo>)OperationContext.Current.IncomingMessageProperties[SwAEncoderConstants.AttachmentProperty];
            return name + " " + Encoding.ASCII.GetString(document) + " " + string.Join(",", parts.Select(p => p.ContentType + ":" + Encoding.ASCII.GetString(p.Content)));
        }
    }

    [ServiceContract]
    public interface INotBytes
    {
        [OperationContract, SwAEncodingBehavior]
        void Store([AttachmentRef(ContentType = "application/pdf")] string document);
    }

    [ServiceContract]
    public interface INoContentType
    {
        [OperationContract, SwAEncodingBehavior]
        void Store([AttachmentRef] byte[] document);
    }

    public class BadService : INotBytes, INoContentType
    {
        public void Store(string document) { }
        public void Store(byte[] document) { }
    }

    public class SwATests
    {
        static string FreeAddress()
        {
            // Binding port 0 lets the system choose a free port, which is then released for the
            // host to take.
            var l = new TcpListener(IPAddress.Loopback, 0);
            l.Start();
            int port = ((IPEndPoint)l.LocalEndpoint).Port;
            l.Stop();
            return "http://127.0.0.1:" + port + "/documents";
        }

        [Fact]
        public void ByteArrayParameter_ArrivesAsMimeAttachment()
        {
            string address = FreeAddress();
            var host = new ServiceHost(typeof(DocumentService));
            // Host and client each use a new SwAHttpBinding with default settings, so both ends
            // encode messages the same way.
            host.AddServiceEndpoint(typeof(IDocumentService), new SwAHttpBinding(), address);
            host.Open();
            try
            {
                var factory = new ChannelFactory<IDocumentService>(new SwAHttpBinding(), address);
                string reply = factory.CreateChannel().Store("referto", Encoding.ASCII.GetBytes("%PDF-1.4"));
                factory.Abort();
                // Exactly one part must arrive, typed application/pdf and holding the same bytes
                // as the parameter.
                Assert.Equal("referto %PDF-1.4 application/pdf:%PDF-1.4", reply);
            }
            finally
            {
                // Abort releases the listener even when the call has failed.
                host.Abort();
            }
        }

        [Fact]
        public void Binding_IsReadFromConfig()
        {
            // Builds the client from the endpoint named documents in the test's configuration
            // file; only the binding's type and its Basic authentication scheme are checked.
            var factory = new ChannelFactory<IDocumentService>("documents");
            var binding = Assert.IsType<SwAHttpBinding>(factory.Endpoint.Binding);
            Assert.Equal(AuthenticationSchemes.Basic, binding.AuthenticationScheme);
        }

        [Fact]
        public void Validate_RejectsBadAttachmentParameters()
        {
            // The description is validated when the host opens, before it listens.
            var notBytes = new ServiceHost(typeof(BadService));
            // INotBytes marks a string parameter and INoContentType gives no ContentType, and each
            // must fail with its own exception type.
            notBytes.AddServiceEndpoint(typeof(INotBytes), new SwAHttpBinding(), FreeAddress());
            Assert.Throws<NoAttachmentsFoundedException>(() => notBytes.Open());

            var noContentType = new ServiceHost(typeof(BadService));
            noContentType.AddServiceEndpoint(typeof(INoContentType), new SwAHttpBinding(), FreeAddress());
            Assert.Throws<NoContentTypeDefinedException>(() => noContentType.Open());
        }
    }
}
