/*
 * Service-side channel listener for the virtual channel transport. Like the factory, it takes the
 * message encoder and the progID and release values from the binding, but its Uri is fixed. Every
 * accepted channel therefore uses that address and, unless CustomChannel is set, a default inner
 * channel named after the address's last path segment. Only input and output shapes can be
 * accepted, and each accept returns a new VirtualChannelDuplexChannel right away.
 */
using System;
using System.ServiceModel.Channels;
using valvivex.ServiceModel.Channels.VirtualChannel.Protocol;
using valvivex.ServiceModel.Channels.VirtualChannel.Shapes;
using System.ServiceModel;

namespace valvivex.ServiceModel.Channels.VirtualChannel
{
    public class VirtualChannelListener<TChannel> : ChannelListenerBase<TChannel> where TChannel : class, IChannel
    {
        private readonly string _scheme;
        private readonly long _maxReceivedMessageSize;
        private readonly string _progId;
        private readonly string _release;
        private readonly MessageEncoderFactory _encoderFactory;
        private BindingContext _context;

        public VirtualChannelListener(VirtualChannelTransportBindingElement transportElement, BindingContext context) : base(context.Binding)
        {
            // Same encoder lookup as the factory: remove the element from the remaining elements,
            // or else find it in the binding parameters.
            var mebe = context.RemainingBindingElements.Remove<MessageEncodingBindingElement>() ??
                       context.BindingParameters.Find<MessageEncodingBindingElement>();
            this._encoderFactory = mebe.CreateMessageEncoderFactory();
            this._scheme = transportElement.Scheme;
            this._maxReceivedMessageSize = transportElement.MaxReceivedMessageSize;
            this._progId = transportElement.ProgId;
            this._release = transportElement.Release;
            _context = context;
        }

        #region ChannelListenerBase implementation

        protected override void OnAbort()
        {
            throw new NotImplementedException();
        }

        protected override void OnClose(TimeSpan timeout)
        {
            throw new NotImplementedException();
        }

        protected override void OnEndClose(IAsyncResult result)
        {
            throw new NotImplementedException();
        }

        protected override IAsyncResult OnBeginClose(TimeSpan timeout, AsyncCallback callback, object state)
        {
            throw new NotImplementedException();
        }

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

        protected override bool OnWaitForChannel(TimeSpan timeout)
        {
            throw new NotImplementedException();
        }

        protected override IAsyncResult OnBeginWaitForChannel(TimeSpan timeout, AsyncCallback callback, object state)
        {
            throw new NotImplementedException();
        }

        protected override bool OnEndWaitForChannel(IAsyncResult result)
        {
            throw new NotImplementedException();
        }

        #endregion

        public override Uri Uri
        {
            // The address does not depend on the binding, and a new Uri is built on each read; its
            // last segment, MDRVCH, becomes the default inner channel name.
            get { return new Uri("vchannel://localhost/MDRVCH"); }
        }

        /// <summary>
        /// Optional IVirtualChannel passed to each accepted channel; when it is null, each channel
        /// builds its own default.
        /// </summary>
        public IVirtualChannel CustomChannel { get; set; }

        protected override TChannel OnAcceptChannel(TimeSpan timeout)
        {
            // IDuplexChannel is not accepted here, unlike in the factory. The timeout is not used,
            // because the channel is created without waiting for a peer.
            if (typeof (TChannel) == typeof (IOutputChannel) || typeof (TChannel) == typeof (IInputChannel))
            {
                var result = new VirtualChannelDuplexChannel(_encoderFactory,
                    new EndpointAddress(Uri),
                    this,
                    Uri,
                    _progId,
                    _release);
                //Passing a custom virtualchannel
                result.InnerChannel = CustomChannel;
                return (TChannel) (object) result;
            }
            throw new NotSupportedException("Channel non supportato");
        }

        protected override IAsyncResult OnBeginAcceptChannel(TimeSpan timeout, AsyncCallback callback, object state)
        {
            throw new NotImplementedException();
        }

        protected override TChannel OnEndAcceptChannel(IAsyncResult result)
        {
            throw new NotImplementedException();
        }
    }
}
