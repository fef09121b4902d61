/*
 * The encoding element, its factory and the encoder form the chain WCF follows. The element
 * registers itself among the binding parameters, the transport asks it for the factory, and the
 * factory hands out one shared encoder. The encoder wraps a UTF-8 SOAP 1.1 text encoder. Writing
 * serializes the envelope with it and wraps envelope and attachments in MIME parts. Reading splits
 * the MIME body, inlines the attachments and passes the rebuilt envelope to the text encoder.
 * Other content types go straight to the text encoder.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.ServiceModel.Channels;
using System.Text;
using System.Xml;

namespace valvivex.ServiceModel.SwA
{
    /// <summary>
    /// Binding element of the SwA encoder.
    /// </summary>
    public class SwAMessageEncodingBindingElement : MessageEncodingBindingElement
    {
        public override MessageVersion MessageVersion
        {
            // The version is fixed: the setter ignores assignments, so the encoder always produces
            // SOAP 1.1.
            get { return MessageVersion.Soap11; }
            set { }
        }

        public override MessageEncoderFactory CreateMessageEncoderFactory()
        {
            return new SwAMessageEncoderFactory();
        }

        public override BindingElement Clone()
        {
            return new SwAMessageEncodingBindingElement();
        }

        public override IChannelFactory<TChannel> BuildChannelFactory<TChannel>(BindingContext context)
        {
            // Registering itself here is how the transport below finds the encoder. The virtual
            // channel transport's AddEncoder checks for exactly this.
            context.BindingParameters.Add(this);
            return context.BuildInnerChannelFactory<TChannel>();
        }

        public override IChannelListener<TChannel> BuildChannelListener<TChannel>(BindingContext context)
        {
            context.BindingParameters.Add(this);
            return context.BuildInnerChannelListener<TChannel>();
        }

        public override bool CanBuildChannelListener<TChannel>(BindingContext context)
        {
            return context.CanBuildInnerChannelListener<TChannel>();
        }
    }

    public class SwAMessageEncoderFactory : MessageEncoderFactory
    {
        /// <summary>
        /// One encoder serves every message from this factory. Its only state is the read-only
        /// inner text encoder.
        /// </summary>
        private readonly SwAMessageEncoder _encoder = new SwAMessageEncoder();

        public override MessageEncoder Encoder
        {
            get { return _encoder; }
        }

        public override MessageVersion MessageVersion
        {
            get { return _encoder.MessageVersion; }
        }
    }

    /// <summary>
    /// Writes a message as multipart/related: the SOAP envelope (Content-ID MimeContentId), then
    /// one binary part per AttachmentInfo of the message property. Reading puts each part
    /// referred to by href="cid:..." back into its element as base64 and lists the parts in the
    /// same property.
    /// </summary>
    public class SwAMessageEncoder : MessageEncoder
    {
        private readonly MessageEncoder _soapEncoder =
            new TextMessageEncodingBindingElement(MessageVersion.Soap11, Encoding.UTF8).CreateMessageEncoderFactory().Encoder;

        private static string Boundary
        {
            // The same boundary is used for every message. ContentType advertises it along with a
            // start parameter naming the envelope part. For example, with MimeContentId "x" the
            // boundary is "MIME_boundary_x" and start is "<x>".
            get { return "MIME_boundary_" + SwAEncoderConstants.MimeContentId; }
        }

        public override string ContentType
        {
            get { return "multipart/related; type=\"text/xml\"; boundary=\"" + Boundary + "\"; start=\"<" + SwAEncoderConstants.MimeContentId + ">\""; }
        }

        public override string MediaType
        {
            get { return "multipart/related"; }
        }

        public override MessageVersion MessageVersion
        {
            get { return _soapEncoder.MessageVersion; }
        }

        public override bool IsContentTypeSupported(string contentType)
        {
            // Accepts multipart/related or anything the text encoder accepts. This matches the
            // fallback in the private ReadMessage.
            return contentType.StartsWith(MediaType, StringComparison.OrdinalIgnoreCase) || _soapEncoder.IsContentTypeSupported(contentType);
        }

        public override Message ReadMessage(ArraySegment<byte> buffer, BufferManager bufferManager, string contentType)
        {
            // The bytes are copied out before the pooled buffer goes back to the manager, so
            // parsing never touches a returned buffer.
            byte[] data = new byte[buffer.Count];
            Array.Copy(buffer.Array, buffer.Offset, data, 0, buffer.Count);
            bufferManager.ReturnBuffer(buffer.Array);
            return ReadMessage(data, contentType);
        }

        public override Message ReadMessage(Stream stream, int maxSizeOfHeaders, string contentType)
        {
            // maxSizeOfHeaders is not used; the whole stream is read into memory first.
            var data = new MemoryStream();
            stream.CopyTo(data);
            return ReadMessage(data.ToArray(), contentType);
        }

        private Message ReadMessage(byte[] data, string contentType)
        {
            if (!contentType.StartsWith(MediaType, StringComparison.OrdinalIgnoreCase))
                return _soapEncoder.ReadMessage(new MemoryStream(data), int.MaxValue, contentType);

            // A boundary parameter is required, and the indexer throws KeyNotFoundException
            // without one. start is optional.
            var parameters = ContentTypeParameters(contentType);
            string start;
            parameters.TryGetValue("start", out start);

            // Split the body on the boundary lines; each part is headers, blank line, content.
            byte[] delimiter = Encoding.ASCII.GetBytes("--" + parameters["boundary"]);
            var parts = new List<AttachmentInfo>();
            // Trace with boundary "b" and data "--b\r\nContent-ID: <e>\r\n\r\n<env/>\r\n--b--".
            // position is 0 and partStart is 3. The content runs from after the blank line up to
            // the CRLF before the second "--b". The next pass sees "--" after that delimiter and
            // stops.
            int position = IndexOf(data, delimiter, 0);
            while (position >= 0)
            {
                int partStart = position + delimiter.Length;
                // Two dashes right after a delimiter mark the closing delimiter.
                if (partStart + 1 < data.Length && data[partStart] == '-' && data[partStart + 1] == '-')
                    break;
                int headersEnd = IndexOf(data, Encoding.ASCII.GetBytes("\r\n\r\n"), partStart);
                int next = IndexOf(data, delimiter, headersEnd);
                // The header block begins with the CRLF that ends the delimiter line, and
                // RemoveEmptyEntries drops it. Each header splits at its first colon only. A
                // repeated header name makes ToDictionary throw.
                var headers = Encoding.ASCII.GetString(data, partStart, headersEnd - partStart)
                    .Split(new[] { "\r\n" }, StringSplitOptions.RemoveEmptyEntries)
                    .Select(h => h.Split(new[] { ':' }, 2))
                    .ToDictionary(h => h[0].Trim().ToLowerInvariant(), h => h[1].Trim());
                int contentStart = headersEnd + 4;
                int contentEnd = next - 2; // CRLF before the boundary
                byte[] content = new byte[contentEnd - contentStart];
                Array.Copy(data, contentStart, content, 0, content.Length);
                string id;
                headers.TryGetValue("content-id", out id);
                string type;
                headers.TryGetValue("content-type", out type);
                // Angle brackets are stripped from the Content-ID. A part without one gets an
                // empty id.
                parts.Add(new AttachmentInfo { ContentId = (id ?? string.Empty).Trim('<', '>'), ContentType = type, Content = content });
                position = next;
            }

            // The root is the part named by start. If start is missing or matches no part, the
            // first part is used.
            AttachmentInfo root = parts.FirstOrDefault(p => start != null && "<" + p.ContentId + ">" == start) ?? parts[0];
            parts.Remove(root);

            var envelope = new XmlDocument();
            envelope.PreserveWhitespace = true;
            envelope.Load(new MemoryStream(root.Content));
            // ToList takes a snapshot before the elements are edited. The "cid:" prefix is four
            // characters. First throws InvalidOperationException when no part has the id. Inlined
            // parts stay in the list.
            foreach (var element in envelope.SelectNodes("//*[starts-with(@href, 'cid:')]").OfType<XmlElement>().ToList())
            {
                string cid = element.GetAttribute("href").Substring(4);
                var attachment = parts.First(p => p.ContentId == cid);
                element.RemoveAttribute("href");
                element.InnerText = Convert.ToBase64String(attachment.Content);
            }

            var soap = new MemoryStream();
            envelope.Save(soap);
            soap.Position = 0;
            // The root part's content type drives the text encoder. A part without one is read as
            // UTF-8 text/xml.
            Message message = _soapEncoder.ReadMessage(soap, int.MaxValue, root.ContentType ?? "text/xml; charset=utf-8");
            message.Properties[SwAEncoderConstants.AttachmentProperty] = parts;
            return message;
        }

        public override ArraySegment<byte> WriteMessage(Message message, int maxMessageSize, BufferManager bufferManager, int messageOffset)
        {
            var stream = new MemoryStream();
            WriteMessage(message, stream);
            // The message is written to memory first, then copied into a pooled buffer starting at
            // messageOffset. GetBuffer can be longer than the data, so only Length bytes are
            // copied.
            byte[] buffer = bufferManager.TakeBuffer(messageOffset + (int)stream.Length);
            Array.Copy(stream.GetBuffer(), 0, buffer, messageOffset, (int)stream.Length);
            return new ArraySegment<byte>(buffer, messageOffset, (int)stream.Length);
        }

        public override void WriteMessage(Message message, Stream stream)
        {
            object property;
            // The property must hold a List<AttachmentInfo>, or the cast throws. Without the
            // property, only the envelope part is written.
            var attachments = message.Properties.TryGetValue(SwAEncoderConstants.AttachmentProperty, out property)
                ? (List<AttachmentInfo>)property
                : new List<AttachmentInfo>();

            var soap = new MemoryStream();
            _soapEncoder.WriteMessage(message, soap);

            // The envelope part carries MimeContentId, matching the start parameter in
            // ContentType, so a reader picks it as the root.
            WritePart(stream, _soapEncoder.ContentType, "8bit", SwAEncoderConstants.MimeContentId, soap.ToArray());
            foreach (var attachment in attachments)
                WritePart(stream, attachment.ContentType, "binary", attachment.ContentId, attachment.Content);
            byte[] end = Encoding.ASCII.GetBytes("--" + Boundary + "--\r\n");
            stream.Write(end, 0, end.Length);
        }

        /// <summary>
        /// Each part is written as the delimiter line, three headers, a blank line, the content and
        /// a trailing CRLF. The reader removes that CRLF with next - 2.
        /// </summary>
        private static void WritePart(Stream stream, string contentType, string transferEncoding, string contentId, byte[] content)
        {
            byte[] headers = Encoding.ASCII.GetBytes(
                "--" + Boundary + "\r\n" +
                "Content-Type: " + contentType + "\r\n" +
                "Content-Transfer-Encoding: " + transferEncoding + "\r\n" +
                "Content-ID: <" + contentId + ">\r\n\r\n");
            stream.Write(headers, 0, headers.Length);
            stream.Write(content, 0, content.Length);
            stream.Write(new byte[] { 13, 10 }, 0, 2);
        }

        private static Dictionary<string, string> ContentTypeParameters(string contentType)
        {
            // Only parameters after the first ';' are kept, with keys lowercased and quotes
            // stripped. For example, 'multipart/related; type="text/xml"; boundary="b"' gives
            // type=text/xml and boundary=b. A parameter without '=' makes p[1] throw.
            return contentType.Split(';').Skip(1)
                .Select(p => p.Split(new[] { '=' }, 2))
                .ToDictionary(p => p[0].Trim().ToLowerInvariant(), p => p[1].Trim().Trim('"'));
        }

        private static int IndexOf(byte[] data, byte[] pattern, int from)
        {
            // Plain byte-by-byte search starting at from. Returns -1 when the pattern is absent.
            for (int i = from; i <= data.Length - pattern.Length; i++)
            {
                int j = 0;
                while (j < pattern.Length && data[i + j] == pattern[j])
                    j++;
                if (j == pattern.Length)
                    return i;
            }
            return -1;
        }
    }
}
