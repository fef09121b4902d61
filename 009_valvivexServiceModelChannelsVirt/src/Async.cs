/*
 * Provides two IAsyncResult helpers built on a base AsyncResult: one that finishes inside its own
 * constructor, and one that carries a typed value out through its static End. The typed helper
 * stores its value first and only then completes, so End, which casts the result and reads Data,
 * returns what Complete was given.
 */
using System;
using System.ServiceModel.Channels;

namespace valvivex.ServiceModel.Channels.VirtualChannel
{
    internal class CompletedAsyncResult : AsyncResult
    {
        public CompletedAsyncResult(AsyncCallback callback, object state)
            : base(callback, state)
        {
            Complete(true);
        }

        public static void End(IAsyncResult result)
        {
            AsyncResult.End<CompletedAsyncResult>(result);
        }
    }

    internal abstract class TypedAsyncResult<T> : AsyncResult
    {
        T data;

        protected TypedAsyncResult(AsyncCallback callback, object state)
            : base(callback, state)
        {
        }

        public T Data
        {
            get { return data; }
        }

        protected void Complete(T data, bool completedSynchronously)
        {
            this.data = data;
            Complete(completedSynchronously);
        }

        public static T End(IAsyncResult result)
        {
            TypedAsyncResult<T> completion = AsyncResult.End<TypedAsyncResult<T>>(result);
            return completion.Data;

        }

    }
}
