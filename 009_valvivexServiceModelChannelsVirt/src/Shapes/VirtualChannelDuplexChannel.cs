/*
 * Implements a duplex channel over the virtual-channel base. Sends go out through the base's
 * request sender. Synchronous receives block on the base's response wait and then decode the bytes
 * the base last read. The asynchronous try-receive pair goes through the base's message queue
 * instead, and the other Begin/End methods throw NotSupportedException. A nested generic async
 * result keeps its completion state under a lock and signals through a manual-reset event and a
 * thread-pool callback.
 */
using System;
using System.Threading;
using System.ServiceModel;
using System.ServiceModel.Channels;
using System.Diagnostics;

namespace valvivex.ServiceModel.Channels.VirtualChannel.Shapes
{
    // IDuplexChannel + IInputChannel.
    class VirtualChannelDuplexChannel : VirtualChannelBase, IDuplexChannel
    {
        private readonly Uri _via;

        public VirtualChannelDuplexChannel(MessageEncoderFactory encoderFactory, EndpointAddress address, ChannelManagerBase parent, Uri via, string componentProgId, string release)
            : base(encoderFactory, address, parent, componentProgId, release)
        {
            _via = via;
        }

        #region IChannel Members

        public Message Receive()
        {
            TraceSource.TraceEvent(TraceEventType.Information, 1, "Receiving message...");
            // Delegates with the base's default receive timeout, so a missing message ends in the
            // TimeoutException thrown by the overload below.
            return Receive(DefaultReceiveTimeout);
        }

        public Message Receive(TimeSpan timeout)
        {
            TraceSource.TraceEvent(TraceEventType.Information, 1, "Receiving message...1");
            // WaitForMessage just passes through to the base's WaitForResponse. A false result
            // means nothing arrived in time, so the error is traced and a TimeoutException is
            // thrown rather than null returned.
            if (!WaitForMessage(timeout))
            {
                TraceSource.TraceEvent(TraceEventType.Error, 1, "Receive timeout");
                throw new TimeoutException("Receive timeout");
            }

            TraceSource.TraceEvent(TraceEventType.Information, 1, "Message received");

            // The raw buffer is written to the message trace source before decoding, so it is
            // logged even if ReadMessage then fails on it.
            MessageSource.TraceData(TraceEventType.Information, 1, LastReadedData);
            return ReadMessage(LastReadedData);
        }

        public IAsyncResult BeginReceive(AsyncCallback callback, object state)
        {
            throw new NotSupportedException();
        }

        public IAsyncResult BeginReceive(TimeSpan timeout, AsyncCallback callback, object state)
        {
            throw new NotSupportedException();
        }

        public Message EndReceive(IAsyncResult result)
        {
            throw new NotSupportedException();
        }

        public bool TryReceive(TimeSpan timeout, out Message message)
        {
            // The out parameter is cleared first, so a timeout leaves the caller with null and
            // false instead of an exception. Unlike Receive, nothing is traced here.
            message = null;
            if (!WaitForMessage(timeout))
                return false;
            message = ReadMessage(LastReadedData);
            return true;
        }

        public IAsyncResult BeginTryReceive(TimeSpan timeout, AsyncCallback callback, object state)
        {
            // Unlike the synchronous receives, this pair reads from the base's MessageQueue, not
            // from the wait and LastReadedData path, so the two ways of receiving draw on
            // different sources.
            return MessageQueue.BeginDequeue(timeout, callback, state);
        }

        public bool EndTryReceive(IAsyncResult r, out Message message)
        {
            return MessageQueue.EndDequeue(r, out message);
        }

        public bool WaitForMessage(TimeSpan timeout)
        {
            return WaitForResponse(timeout);
        }

        public IAsyncResult BeginWaitForMessage(TimeSpan timeout, AsyncCallback callback, object state)
        {
            throw new NotSupportedException();
        }

        public bool EndWaitForMessage(IAsyncResult result)
        {
            throw new NotSupportedException();
        }
        #endregion

        #region IInputChannel Members

        public EndpointAddress LocalAddress
        {
            get { return RemoteAddress; }
        }

        #endregion

        #region IOutputChannel Members

        public void Send(Message message)
        {
            Send(message, DefaultSendTimeout);
        }

        public void Send(Message message, TimeSpan timeout)
        {
            // Hands the message to the base's InternalSendRequest, the same call
            // VirtualChannelRequestChannel.Request makes before it waits for a reply.
            InternalSendRequest(message, timeout);
        }

        public IAsyncResult BeginSend(Message message, AsyncCallback callback, object state)
        {
            throw new NotSupportedException();
        }

        public IAsyncResult BeginSend(Message message, TimeSpan timeout, AsyncCallback callback, object state)
        {
            throw new NotSupportedException();
        }

        public void EndSend(IAsyncResult result)
        {
            throw new NotSupportedException();
        }

        #endregion

        public Uri Via
        {
            get { return _via; }
        }



        /// <summary>
        /// A generic IAsyncResult whose state is read and written under syncRoot_. A completer on
        /// one thread and the property getters on another therefore see a consistent completed
        /// flag, value and exception.
        /// </summary>
        internal class AsyncResult<T> : IAsyncResult, IDisposable
        {
            readonly AsyncCallback callback_;
            bool completed_;
            bool completedSynchronously_;
            readonly object asyncState_;
            /// <summary>
            /// Manual-reset, so once set it stays signalled and every later wait on AsyncWaitHandle
            /// returns at once.
            /// </summary>
            readonly ManualResetEvent waitHandle_;

            T result_;
            Exception e_;
            readonly object syncRoot_;

            internal AsyncResult(AsyncCallback cb, object state)
                : this(cb, state, false)
            {
            }

            internal AsyncResult(AsyncCallback cb, object state, bool completed)
            {
                callback_ = cb;
                asyncState_ = state;
                completed_ = completed;
                completedSynchronously_ = completed;
                waitHandle_ = new ManualResetEvent(false);
                syncRoot_ = new object();
            }

            public object AsyncState
            {
                get { return asyncState_; }
            }

            public WaitHandle AsyncWaitHandle
            {
                get { return waitHandle_; }
            }

            public bool CompletedSynchronously
            {
                get
                {
                    bool result;
                    lock (syncRoot_)
                    {
                        result = completedSynchronously_;
                    }
                    return result;
                }
            }

            public bool IsCompleted
            {
                get
                {
                    bool result;
                    lock (syncRoot_)
                    {
                        result = completed_;
                    }
                    return result;
                }
            }

            public void Dispose()
            {
                Dispose(true);
                GC.SuppressFinalize(this);
            }

            protected virtual void Dispose(bool disposing)
            {
                if (disposing)
                {
                    lock (syncRoot_)
                    {
                        if (waitHandle_ != null)
                            ((IDisposable)waitHandle_).Dispose();
                    }
                }
            }

            internal Exception Exception
            {
                get
                {
                    Exception result;
                    lock (syncRoot_)
                    {
                        result = e_;
                    }
                    return result;
                }
            }

            internal T Result
            {
                get
                {
                    T result;
                    lock (syncRoot_)
                    {
                        result = result_;
                    }
                    return result;
                }
            }

            /// <summary>
            /// The fields are set inside the lock, but the signal goes out only after the lock is
            /// released. The callback and any waiter then read a finished state without contending
            /// for syncRoot_.
            /// </summary>
            internal void Complete(T result, bool completedSynchronously)
            {
                lock (syncRoot_)
                {
                    completed_ = true;
                    completedSynchronously_ = completedSynchronously;
                    result_ = result;
                }
                SignalCompletion();
            }

            /// <summary>
            /// Records the failure in place of a value. Result keeps its default, so a caller must
            /// look at Exception to tell a failure from a default result.
            /// </summary>
            internal void HandleException(Exception e, bool completedSynchronously)
            {
                lock (syncRoot_)
                {
                    completed_ = true;
                    completedSynchronously_ = completedSynchronously;
                    e_ = e;
                }
                SignalCompletion();
            }


            /// <summary>
            /// The handle is set before the callback is queued, so code inside the callback can
            /// wait on AsyncWaitHandle without blocking. The callback runs on a thread-pool thread
            /// even when completedSynchronously is true.
            /// </summary>
            private void SignalCompletion()
            {
                waitHandle_.Set();
                ThreadPool.QueueUserWorkItem(InvokeCallback);
            }

            private void InvokeCallback(object state)
            {
                if (callback_ != null)
                {
                    callback_(this);
                }
            }
        }
    }
}
