using System;

namespace valvivex.ServiceModel.Channels.VirtualChannel.Protocol
{
    /// <summary>
    /// Canale virtuale sottostante al trasporto: apertura, ricezione (evento o lettura), scrittura, chiusura.
    /// </summary>
    public interface IVirtualChannel
    {
        event EventHandler<DataReceivedEventArgs> OnDataReceived;

        void Open();

        string Read();

        string Read(TimeSpan timeout);

        bool Write(string input);

        bool Write(byte[] input);

        void Close();
    }
}
