/*
 * Converts SOAP 1.2 WS-Addressing messages to and from HTML-encoded XML strings. WriteMessage
 * serializes a message without an XML declaration and encodes it. ReadMessage decodes such a
 * string and parses it back into a message.
 */
namespace valvivex.Integra.Connector.Utility
{
    using System;
    using System.IO;
    using System.ServiceModel.Channels;
    using System.Text;
    using System.Web;
    using System.Xml;

    class MdrHelper
    {
        internal static XmlReader CreateXmlReader(string input)
        {
            // The input is HTML-encoded XML, and decoding restores the markup before parsing, for
            // example "&lt;a/&gt;" becomes "<a/>". This reverses WriteMessage.
            string htmlDecoded = HttpUtility.HtmlDecode(input);
            byte[] messageBytes = Encoding.UTF8.GetBytes(htmlDecoded);

            // Max quotas lift the reader's limits on depth, string length and array size.
            return XmlDictionaryReader.CreateTextReader(messageBytes, 0, (messageBytes as Array).Length, XmlDictionaryReaderQuotas.Max);
        }

        internal static Message ReadMessage(string vchannelResponseMessage)
        {
            // 4096 is the maximum total size, in bytes, allowed for the message headers.
            return Message.CreateMessage(CreateXmlReader(vchannelResponseMessage), 4096, MessageVersion.Soap12WSAddressing10);
        }

        internal static string WriteMessage(Message message)
        {
            var sb = new StringBuilder();
            // Omitting the declaration keeps the string to the message markup alone.
            var writer = XmlWriter.Create(sb, new XmlWriterSettings { OmitXmlDeclaration = true });
            message.WriteMessage(writer);

            writer.Flush();
            writer.Close();

            return HttpUtility.HtmlEncode(sb.ToString());
        }
    }
}
