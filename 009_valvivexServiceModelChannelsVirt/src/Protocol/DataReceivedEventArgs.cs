/*
 * Event data carrying one block of text received from a virtual channel.
 */
using System;

namespace valvivex.ServiceModel.Channels.VirtualChannel.Protocol
{
    public class DataReceivedEventArgs : EventArgs
    {
        public string Data { get; set; }
    }
}
