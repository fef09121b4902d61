// Example of 010 SwA: a service and its client on 127.0.0.1 (address in App.config); the byte[]
// parameter of Store travels as a MIME attachment.
// Usage: SwAExample.exe [file]
using System;
using System.Collections.Generic;
using System.IO;
using System.Security.Cryptography;
using System.ServiceModel;
using System.Text;
using valvivex.ServiceModel.SwA;

namespace SwAExample
{
    [ServiceContract]
    public interface IDocumentService
    {
        /// <summary>
        /// With SwAEncodingBehavior on the operation and AttachmentRef on the parameter, document
        /// travels as a MIME part of type application/octet-stream instead of inside the SOAP body.
        /// </summary>
        [OperationContract, SwAEncodingBehavior]
        string Store(string name, [AttachmentRef(ContentType = "application/octet-stream")] byte[] document);
    }

    public class DocumentService : IDocumentService
    {
        public string Store(string name, byte[] document)
        {
            // Reads the attachment list stored in the incoming message properties under
            // SwAEncoderConstants.AttachmentProperty, and lists each part's content type and
            // length.
            var attachments = (List<AttachmentInfo>)OperationContext.Current.IncomingMessageProperties[SwAEncoderConstants.AttachmentProperty];
            string parts = string.Join(", ", attachments.ConvertAll(a => a.ContentType + " " + a.Content.Length + " bytes"));
            // The SHA-1 is written as upper-case hex without dashes. For example, the bytes 0A 1B
            // print as "0A1B".
            return string.Format("{0}: {1} bytes, SHA-1 {2} (MIME parts: {3})",
                name, document.Length, BitConverter.ToString(SHA1.Create().ComputeHash(document)).Replace("-", ""), parts);
        }
    }

    static class Program
    {
        static void Main(string[] args)
        {
            // With no file argument, the document is the UTF-8 text "Referto di prova" and its
            // name is "referto.txt".
            byte[] document = args.Length > 0 ? File.ReadAllBytes(args[0]) : Encoding.UTF8.GetBytes("Referto di prova");
            string name = args.Length > 0 ? Path.GetFileName(args[0]) : "referto.txt";

            // The host takes its endpoint from App.config, and the first endpoint's address is
            // printed.
            using (var host = new ServiceHost(typeof(DocumentService)))
            {
                host.Open();
                Console.WriteLine("Service on " + host.Description.Endpoints[0].Address);

                // The client endpoint is the one named "documents" in App.config.
                var factory = new ChannelFactory<IDocumentService>("documents");
                IDocumentService client = factory.CreateChannel();
                Console.WriteLine("Sent {0}: {1} bytes", name, document.Length);
                Console.WriteLine("Reply: " + client.Store(name, document));
                // The client factory is closed before the host it calls.
                factory.Close();
                host.Close();
            }
        }
    }
}
