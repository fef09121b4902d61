/*
 * Configuration element that lets a config file select the virtual channel transport. It names
 * VirtualChannelTransportBindingElement as its binding element type and creates a default instance
 * of it for the base element to fill.
 */
using System;
using System.ServiceModel.Channels;
using System.ServiceModel.Configuration;

namespace valvivex.ServiceModel.Channels.VirtualChannel.Configuration
{
    public class VirtualChannelTransportElement : TransportElement
    {
        public override Type BindingElementType
        {
            get { return typeof (VirtualChannelTransportBindingElement); }
        }

        protected override TransportBindingElement CreateDefaultBindingElement()
        {
            return new VirtualChannelTransportBindingElement();
        }
    }
}
