/*
 * Extension that parses a complete serialized message from a byte buffer, copies all of its
 * headers onto an existing message, and then closes the parsed copy.
 */
using System;
using System.ServiceModel.Channels;
using System.Xml;

namespace valvivex.ServiceModel.Channels.VirtualChannel
{
    internal static class Extensions
    {
        public static void WriteHeaders(this Message message, byte[] messageBuffer)
        {
            var reader = XmlDictionaryReader.CreateTextReader(messageBuffer, XmlDictionaryReaderQuotas.Max);
            // The buffer is parsed under the target's own message version, so the copied headers
            // match its envelope version.
            var newMessage = Message.CreateMessage(reader, int.MaxValue, message.Version);
            message.Headers.CopyHeadersFrom(newMessage);
            newMessage.Close();
        }
    }
}
