/*
 * Message body writer that takes the body out of a serialized XML envelope held as bytes. Each
 * write parses the buffer again, finds each element whose local name is Body, in any namespace,
 * and copies the first content node inside it, with its subtree, to the output writer.
 */
using System.ServiceModel.Channels;
using System.Xml;

namespace valvivex.ServiceModel.Channels.VirtualChannel.Description
{
    internal class VirtualChannelBodyWriter : BodyWriter
    {
        private readonly byte[] _buffer;

        /// <summary>
        /// Passing true marks the body as buffered, so it may be written more than once; each write
        /// re-reads the same byte array, which must stay unchanged.
        /// </summary>
        public VirtualChannelBodyWriter(byte[] buffer) : base(true)
        {
            _buffer = buffer;
        }

        protected override void OnWriteBodyContents(XmlDictionaryWriter writer)
        {
            var reader = XmlDictionaryReader.CreateTextReader(_buffer, XmlDictionaryReaderQuotas.Max);
            using (reader)
            {
                reader.ReadStartElement();
                while (reader.Read())
                {
                    // Empty Body elements are skipped here, and a Body holding only whitespace
                    // reaches its end tag at MoveToContent and is skipped below.
                    if (reader.NodeType == XmlNodeType.Element && reader.LocalName == "Body" && !reader.IsEmptyElement)
                    {
                        // Moves from the Body start tag onto its first content child, skipping
                        // whitespace, which WriteNode then copies together with its subtree.
                        if (reader.Read() && reader.MoveToContent() != XmlNodeType.EndElement)
                        {
                            writer.WriteNode(reader, false);
                        }
                    }
                }
            }
        }
    }
}
