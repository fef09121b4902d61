/*
 * Runs on the client just before each request is sent. It acts only on the request of the
 * operation it was built for and leaves replies untouched. The attachment bytes are taken from the
 * base64 text the serializer put in the body, so the encoder receives raw bytes plus references.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.ServiceModel;
using System.ServiceModel.Channels;
using System.ServiceModel.Description;
using System.ServiceModel.Dispatcher;
using System.Xml;

namespace valvivex.ServiceModel.SwA
{
    /// <summary>
    /// Moves the [AttachmentRef] parameters of one operation out of the request body: each
    /// element becomes href="cid:..." and its bytes go in the message property the encoder
    /// writes as MIME parts.
    /// </summary>
    public class SwAMessageInspector : IClientMessageInspector
    {
        private readonly OperationDescription _operation;

        public SwAMessageInspector(OperationDescription operationDescription)
        {
            _operation = operationDescription;
        }

        public object BeforeSendRequest(ref Message request, IClientChannel channel)
        {
            // Messages[0] is the operation's input message. Requests of other operations pass
            // through unchanged. The returned correlation state is always null.
            if (request.Headers.Action != _operation.Messages[0].Action)
                return null;

            // Body elements are matched to these parameter names by local name, so each element
            // name must equal its parameter name.
            var attachmentParameters = _operation.SyncMethod.GetParameters()
                .Where(p => p.GetCustomAttributes(typeof(AttachmentRefAttribute), true).Length > 0)
                .ToDictionary(p => p.Name, p => (AttachmentRefAttribute)p.GetCustomAttributes(typeof(AttachmentRefAttribute), true)[0]);

            var body = new XmlDocument();
            using (var reader = request.GetReaderAtBodyContents())
                body.Load(reader);

            var attachments = new List<AttachmentInfo>();
            // Only direct children of the body's wrapper element are examined.
            foreach (var element in body.DocumentElement.ChildNodes.OfType<XmlElement>())
            {
                AttachmentRefAttribute attachmentRef;
                if (!attachmentParameters.TryGetValue(element.LocalName, out attachmentRef))
                    continue;

                // Each attachment gets a fresh GUID as its content id. ContentType comes from the
                // attribute as-is, even when null. Text that is not valid base64 throws
                // FormatException.
                var attachment = new AttachmentInfo
                {
                    ContentId = Guid.NewGuid().ToString(),
                    ContentType = attachmentRef.ContentType,
                    Content = Convert.FromBase64String(element.InnerText)
                };
                element.RemoveAll();
                element.SetAttribute("href", "cid:" + attachment.ContentId);
                attachments.Add(attachment);
            }

            // Reading the body consumed the original message, so a new one is built from the
            // edited body. Headers and properties are copied, and the attachment list is set last
            // so it replaces any earlier value.
            var message = Message.CreateMessage(request.Version, null, new XmlNodeReader(body.DocumentElement));
            message.Headers.CopyHeadersFrom(request);
            message.Properties.CopyProperties(request.Properties);
            message.Properties[SwAEncoderConstants.AttachmentProperty] = attachments;
            request = message;
            return null;
        }

        public void AfterReceiveReply(ref Message reply, object correlationState)
        {
        }
    }
}
