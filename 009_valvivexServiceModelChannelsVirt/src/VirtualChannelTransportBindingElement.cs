/*
 * Lets the virtual channel be used as a WCF transport. Channel stacks over this element end in
 * VirtualChannelFactory or VirtualChannelListener. Each receives the element itself, the build
 * context, and the CustomChannel set here. Every build first makes sure an encoding element is
 * present among the binding parameters.
 */
using System.ServiceModel.Channels;
using valvivex.ServiceModel.Channels.VirtualChannel.Protocol;

namespace valvivex.ServiceModel.Channels.VirtualChannel
{
    /// <summary>
    /// Transport "vchannel": builds VirtualChannelFactory (duplex, output, input, request) and
    /// VirtualChannelListener (input, output), carrying ProgId, Release and CustomChannel to them.
    /// </summary>
    public class VirtualChannelTransportBindingElement : TransportBindingElement
    {
        public VirtualChannelTransportBindingElement()
        {
        }

        /// <summary>
        /// base(other) copies the inherited transport settings. CustomChannel is copied by
        /// reference, so every clone shares the same IVirtualChannel instance.
        /// </summary>
        protected VirtualChannelTransportBindingElement(VirtualChannelTransportBindingElement other) : base(other)
        {
            ProgId = other.ProgId;
            Release = other.Release;
            CustomChannel = other.CustomChannel;
        }

        public string ProgId { get; set; }

        public string Release { get; set; }

        public IVirtualChannel CustomChannel { get; set; }

        public override string Scheme
        {
            get { return "vchannel"; }
        }

        public override BindingElement Clone()
        {
            return new VirtualChannelTransportBindingElement(this);
        }

        public override bool CanBuildChannelFactory<TChannel>(BindingContext context)
        {
            return typeof(TChannel) == typeof(IDuplexChannel) || typeof(TChannel) == typeof(IOutputChannel) ||
                   typeof(TChannel) == typeof(IInputChannel) || typeof(TChannel) == typeof(IRequestChannel);
        }

        /// <summary>
        /// Listeners exist only for input and output. A service needing a reply or duplex listener
        /// over this transport gets false here.
        /// </summary>
        public override bool CanBuildChannelListener<TChannel>(BindingContext context)
        {
            return typeof(TChannel) == typeof(IInputChannel) || typeof(TChannel) == typeof(IOutputChannel);
        }

        public override IChannelFactory<TChannel> BuildChannelFactory<TChannel>(BindingContext context)
        {
            AddEncoder(context);
            return new VirtualChannelFactory<TChannel>(this, context) { CustomChannel = CustomChannel };
        }

        public override IChannelListener<TChannel> BuildChannelListener<TChannel>(BindingContext context)
        {
            AddEncoder(context);
            // Casting through object defers the type check to run time. A mismatch would surface
            // there as InvalidCastException.
            return (IChannelListener<TChannel>)(object)new VirtualChannelListener<TChannel>(this, context) { CustomChannel = CustomChannel };
        }

        /// <summary>
        /// The factory and the listener look for the encoding element among the binding
        /// parameters; Mono's encoding elements do not put themselves there, so the binding's one is.
        /// </summary>
        private static void AddEncoder(BindingContext context)
        {
            // The element is added only when absent, so an encoder that registered itself, as
            // SwAMessageEncodingBindingElement does, is not added twice.
            if (context.BindingParameters.Find<MessageEncodingBindingElement>() == null)
            {
                context.BindingParameters.Add(context.Binding.Elements.Find<MessageEncodingBindingElement>());
            }
        }
    }
}
