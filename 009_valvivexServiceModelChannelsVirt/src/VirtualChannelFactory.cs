/*
 * Client-side channel factory for the virtual channel transport. Its constructor takes the message
 * encoder and the progID and release values from the binding, and each created channel receives
 * them along with the factory's CustomChannel. Duplex, output and input shapes all get a
 * VirtualChannelDuplexChannel, request shapes get a VirtualChannelRequestChannel, and any other
 * shape is refused with NotSupportedException.
 */
using System;
using System.ServiceModel;
using System.ServiceModel.Channels;
using valvivex.ServiceModel.Channels.VirtualChannel.Protocol;
using valvivex.ServiceModel.Channels.VirtualChannel.Shapes;

namespace valvivex.ServiceModel.Channels.VirtualChannel
{
    public class VirtualChannelFactory<TChannel> : ChannelFactoryBase<TChannel>
    {
        private readonly string _scheme;
        private readonly long _maxReceivedMessageSize;
        private readonly String _progId;
        private readonly String _release;
        private readonly MessageEncoderFactory _encoderFactory;

        public VirtualChannelFactory(VirtualChannelTransportBindingElement transportElement, BindingContext context) : base(context.Binding)
        {
            // The encoding element is removed from the remaining elements so no later element
            // builds it again; otherwise it is looked up in the binding parameters, and one of the
            // two must supply it.
            var mebe = context.RemainingBindingElements.Remove<MessageEncodingBindingElement>() ??
                       context.BindingParameters.Find<MessageEncodingBindingElement>();
            _encoderFactory = mebe.CreateMessageEncoderFactory();
            _scheme = transportElement.Scheme;
            _maxReceivedMessageSize = transportElement.MaxReceivedMessageSize;
            _progId = transportElement.ProgId;
            _release = transportElement.Release;
        }

        //Concrete channel
        public IVirtualChannel CustomChannel { get; set; }

        protected override void OnOpen(TimeSpan timeout)
        {
        }

        protected override IAsyncResult OnBeginOpen(TimeSpan timeout, AsyncCallback callback, object state)
        {
            throw new NotImplementedException();
        }

        protected override void OnEndOpen(IAsyncResult result)
        {
            throw new NotImplementedException();
        }

        protected override TChannel OnCreateChannel(EndpointAddress address, Uri via)
        {
            if (typeof (TChannel) == typeof (IDuplexChannel) || typeof (TChannel) == typeof (IOutputChannel) ||
                typeof (TChannel) == typeof (IInputChannel))
            {
                // Output and input shapes also get the duplex implementation. A null CustomChannel
                // leaves the channel to build its own VirtualChannelAPI the first time
                // InnerChannel is read.
                var result = new VirtualChannelDuplexChannel(_encoderFactory, address, this, via, _progId, _release);
                //Passing a custom virtualchannel
                result.InnerChannel = CustomChannel;
                // The cast goes through object because the concrete class cannot be converted to
                // the type parameter directly.
                return (TChannel) (object) result;
            }
            else if (typeof (TChannel) == typeof (IRequestChannel))
            {
                var result = new VirtualChannelRequestChannel(_encoderFactory, address, this, via, _progId, _release);
                //Passing a custom virtualchannel
                result.InnerChannel = CustomChannel;
                return (TChannel) (object) result;
            }
            else
                throw new NotSupportedException("Channel non supportato");
        }
    }
}
