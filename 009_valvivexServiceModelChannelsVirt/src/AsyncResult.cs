/*
 * Tracks one asynchronous operation for the channel code. A subclass calls Complete once its
 * result is ready. Complete records the outcome, releases every thread blocked on the wait handle
 * and then calls the caller's callback on the completing thread. End can be called before or after
 * completion.
 */
using System;
using System.Threading;

namespace valvivex.ServiceModel.Channels.VirtualChannel
{
    /// <summary>
    /// Base IAsyncResult: Complete signals the wait handle and runs the callback; End waits for it.
    /// </summary>
    internal abstract class AsyncResult : IAsyncResult
    {
        private readonly AsyncCallback _callback;
        private readonly object _state;
        private readonly ManualResetEvent _waitHandle = new ManualResetEvent(false);
        private bool _isCompleted;
        private bool _completedSynchronously;

        protected AsyncResult(AsyncCallback callback, object state)
        {
            _callback = callback;
            _state = state;
        }

        public object AsyncState
        {
            get { return _state; }
        }

        public WaitHandle AsyncWaitHandle
        {
            get { return _waitHandle; }
        }

        public bool CompletedSynchronously
        {
            get { return _completedSynchronously; }
        }

        public bool IsCompleted
        {
            get { return _isCompleted; }
        }

        /// <summary>
        /// The flags are written before the handle is set, so a woken thread sees IsCompleted true.
        /// The handle is set before the callback runs, so a callback that calls End returns at once
        /// instead of blocking.
        /// </summary>
        protected void Complete(bool completedSynchronously)
        {
            _completedSynchronously = completedSynchronously;
            _isCompleted = true;
            _waitHandle.Set();
            if (_callback != null)
            {
                _callback(this);
            }
        }

        /// <summary>
        /// Throws ArgumentException when result is null or of another AsyncResult type. Otherwise
        /// it waits with no timeout.
        /// </summary>
        protected static TAsyncResult End<TAsyncResult>(IAsyncResult result) where TAsyncResult : AsyncResult
        {
            var asyncResult = result as TAsyncResult;
            if (asyncResult == null)
            {
                throw new ArgumentException("IAsyncResult non valido", "result");
            }
            asyncResult.AsyncWaitHandle.WaitOne();
            return asyncResult;
        }
    }
}
