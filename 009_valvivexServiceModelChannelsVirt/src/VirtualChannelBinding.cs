/*
 * Defines a binding made of a text message encoder and the virtual-channel transport element. It
 * exposes the transport's ProgId, Release, custom channel and scheme, plus the encoder's message
 * version, as binding properties.
 */
using System.ServiceModel.Channels;
using valvivex.ServiceModel.Channels.VirtualChannel.Protocol;

namespace valvivex.ServiceModel.Channels.VirtualChannel
{
    public class VirtualChannelBinding : Binding, IBindingRuntimePreferences
    {
        /// <summary>
        /// Both elements live as long as the binding, so the property setters change the same
        /// instances that CreateBindingElements adds later.
        /// </summary>
        readonly MessageEncodingBindingElement messageElement;
        readonly VirtualChannelTransportBindingElement transportElement;

        public VirtualChannelBinding()
        {
            messageElement = new TextMessageEncodingBindingElement();
            transportElement = new VirtualChannelTransportBindingElement();
        }

        public override BindingElementCollection CreateBindingElements()
        {
            BindingElementCollection elements = new BindingElementCollection();
            // The encoder goes in before the transport because WCF expects the transport element
            // last in the stack. A clone is returned so each caller gets its own collection.
            elements.Add(messageElement);
            elements.Add(transportElement);
            return elements.Clone();
        }

        public override string Scheme
        {
            get { return transportElement.Scheme; }
        }

        public string ProgId
        {
            get { return transportElement.ProgId; }
            set { transportElement.ProgId = value; }
        }

        public string Release
        {
            get { return transportElement.Release; }
            set { transportElement.Release = value; }
        }

        public MessageVersion MessageVersion
        {
            get { return messageElement.MessageVersion; }
            set { messageElement.MessageVersion = value; }
        }

        public IVirtualChannel CustomChannel
        {
            get { return transportElement.CustomChannel; }
            set { transportElement.CustomChannel = value; }
        }

        /// <summary>
        /// Fixed at true, which tells the WCF runtime to receive synchronously; this fits the
        /// channels, whose Begin methods throw NotSupportedException.
        /// </summary>
        public bool ReceiveSynchronously
        {
            get
            {
                return true;
            }
        }
    }
}
