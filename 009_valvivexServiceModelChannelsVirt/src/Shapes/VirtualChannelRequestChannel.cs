/*
 * Implements a request-reply channel over the virtual-channel base. A request is sent, the base
 * waits for a reply and then decodes it, all synchronously. The asynchronous request methods throw
 * NotSupportedException.
 */
using System;
using System.ServiceModel.Channels;
using System.ServiceModel;

namespace valvivex.ServiceModel.Channels.VirtualChannel.Shapes
{
    // IRequestChannel.
    class VirtualChannelRequestChannel : VirtualChannelBase, IRequestChannel
    {
        private readonly Uri _via;

        public VirtualChannelRequestChannel(MessageEncoderFactory encoderFactory, EndpointAddress address, ChannelManagerBase parent, Uri via, string componentProgId, string release)
            : base(encoderFactory, address, parent, componentProgId, release)
        {
            _via = via;
        }

        #region IRequestChannel Members

        public IAsyncResult BeginRequest(Message message, TimeSpan timeout, AsyncCallback callback, object state)
        {
            throw new NotSupportedException();
        }

        public IAsyncResult BeginRequest(Message message, AsyncCallback callback, object state)
        {
            // Forwards to the timeout overload, which throws, so this overload also throws
            // NotSupportedException.
            return BeginRequest(message, DefaultReceiveTimeout, callback, state);
        }

        public Message EndRequest(IAsyncResult result)
        {
            throw new NotSupportedException();
        }

        public Message Request(Message message, TimeSpan timeout)
        {
            // The same timeout value is passed to the send, the wait and the read rather than
            // divided among them. If the wait returns false, no read is attempted and a
            // TimeoutException is thrown.
            InternalSendRequest(message, timeout);
            if (!WaitForResponse(timeout))
                throw new TimeoutException("No response");

            return InternalReceiveResponse(timeout);
        }

        public Message Request(Message message)
        {
            return Request(message, DefaultReceiveTimeout);
        }

        #endregion

        public Uri Via
        {
            get { return _via; }
        }
    }
}
