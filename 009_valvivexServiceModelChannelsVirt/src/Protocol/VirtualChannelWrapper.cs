/*
 * Adapter that exposes a VChannelDataClass object from VChannelLib through the IVirtualChannel
 * interface, as an alternative to VirtualChannelAPI. The library's received-data callback is
 * forwarded as the OnDataReceived event, and reads and writes go straight to the library as
 * strings.
 */
using System;
using VChannelLib;

namespace valvivex.ServiceModel.Channels.VirtualChannel.Protocol
{
    public class VirtualChannelWrapper : IVirtualChannel
    {
        private readonly string _channelName;
        private VChannelDataClass _vchannel;

        public VirtualChannelWrapper(string channelName)
        {
            _channelName = channelName;
            _vchannel = new VChannelDataClass();
            _vchannel.OnReceivedData += VchannelOnReceivedData;
        }

        /// <summary>
        /// Wraps each string from the library's callback in DataReceivedEventArgs and raises
        /// OnDataReceived on the same thread.
        /// </summary>
        private void VchannelOnReceivedData(string sDataReceived)
        {
            var args = new DataReceivedEventArgs();
            args.Data = sDataReceived;
            DataReceived(args);
        }

        private void DataReceived(DataReceivedEventArgs e)
        {
            var handler = OnDataReceived;
            if (handler != null) handler(this, e);
        }

        #region IVirtualChannel Members

        /// <summary>
        /// Uses _vchannel, created by the constructor.
        /// </summary>
        public void Open()
        {
            _vchannel.OpenVChannel(_channelName, true, true);
        }

        public event EventHandler<DataReceivedEventArgs> OnDataReceived;

        public string Read()
        {
            // A zero timeout reaches the library as 0 ms.
            return Read(System.TimeSpan.Zero);
        }

        /// <summary>
        /// The whole timeout is passed on in milliseconds.
        /// </summary>
        public string Read(System.TimeSpan timeout)
        {
            return _vchannel.ReadData((int)timeout.TotalMilliseconds, "");
        }

        public bool Write(string input)
        {
            return _vchannel.WriteData(input);
        }

        public bool Write(byte[] input)
        {
            // The bytes are decoded as UTF-16 text, so the library only ever receives strings.
            return Write(System.Text.Encoding.Unicode.GetString(input));
        }

        public void Close()
        {
            // Close only drops the reference without calling the library, so this wrapper cannot
            // be opened, read or written again afterwards.
            _vchannel = null;
        }

        #endregion
    }
}
