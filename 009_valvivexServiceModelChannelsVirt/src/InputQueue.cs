/*
 * Pairs received items with asynchronous readers. EnqueueAndDispatch and BeginDequeue share one
 * lock and either match an item with a waiting reader or store it in its FIFO queue. An item is
 * stored only after every queued waiter has been tried. Each DequeueAsyncResult is claimed once
 * through TryTake, either by an arriving item or by its timeout timer. Finish then runs outside
 * the lock, so callback code never runs while the lock is held.
 */
using System;
using System.Collections.Generic;
using System.Threading;

namespace valvivex.ServiceModel.Channels.VirtualChannel
{
    /// <summary>
    /// Queue of received items: an item goes to the oldest pending dequeue, or waits for the next
    /// one; a dequeue that finds nothing within its timeout ends with false.
    /// </summary>
    internal class InputQueue<T> where T : class
    {
        private readonly Queue<T> _items = new Queue<T>();
        private readonly Queue<DequeueAsyncResult> _waiters = new Queue<DequeueAsyncResult>();
        private readonly object _lock = new object();

        public void EnqueueAndDispatch(T item)
        {
            DequeueAsyncResult waiter = null;
            lock (_lock)
            {
                // Waiters already claimed by their timeout timer fail TryTake and are dropped. The
                // loop then tries the next waiter, so an item is never handed to a timed-out
                // reader.
                while (_waiters.Count > 0 && waiter == null)
                {
                    waiter = _waiters.Dequeue();
                    if (!waiter.TryTake())
                    {
                        waiter = null;
                    }
                }
                if (waiter == null)
                {
                    _items.Enqueue(item);
                }
            }
            if (waiter != null)
            {
                waiter.Finish(true, item, false);
            }
        }

        public IAsyncResult BeginDequeue(TimeSpan timeout, AsyncCallback callback, object state)
        {
            var result = new DequeueAsyncResult(callback, state);
            T item = null;
            lock (_lock)
            {
                // When an item is waiting, the result completes synchronously and its callback
                // runs on this thread before BeginDequeue returns. TryTake only marks the result
                // as claimed, because it was never queued.
                if (_items.Count > 0)
                {
                    item = _items.Dequeue();
                    result.TryTake();
                }
                else
                {
                    _waiters.Enqueue(result);
                    result.StartTimer(timeout);
                }
            }
            if (item != null)
            {
                result.Finish(true, item, true);
            }
            return result;
        }

        /// <summary>
        /// Blocks until completion. A timed-out dequeue returns false with item null.
        /// </summary>
        public bool EndDequeue(IAsyncResult result, out T item)
        {
            var dequeue = DequeueAsyncResult.End(result);
            item = dequeue.Item;
            return dequeue.Success;
        }

        private class DequeueAsyncResult : AsyncResult
        {
            private int _taken;
            private Timer _timer;

            public DequeueAsyncResult(AsyncCallback callback, object state) : base(callback, state)
            {
            }

            public bool Success { get; private set; }

            public T Item { get; private set; }

            /// <summary>
            /// Interlocked.Exchange returns the previous value, so only the first caller sees 0.
            /// For example, if the timer and EnqueueAndDispatch race, the loser gets false: the
            /// timer does nothing and the item goes to the next waiter.
            /// </summary>
            public bool TryTake()
            {
                return Interlocked.Exchange(ref _taken, 1) == 0;
            }

            public void StartTimer(TimeSpan timeout)
            {
                // TimeSpan.MaxValue means waiting forever: no timer is made and only an item can
                // finish the result. The infinite period makes the timer fire at most once.
                if (timeout != TimeSpan.MaxValue)
                {
                    _timer = new Timer(s =>
                    {
                        if (TryTake())
                        {
                            Finish(false, null, false);
                        }
                    }, null, timeout, System.Threading.Timeout.InfiniteTimeSpan);
                }
            }

            public void Finish(bool success, T item, bool completedSynchronously)
            {
                // Disposing the timer cancels a timeout that has not fired yet. This also runs
                // when Finish is called from the timer's own callback.
                if (_timer != null)
                {
                    _timer.Dispose();
                }
                Success = success;
                Item = item;
                Complete(completedSynchronously);
            }

            public static DequeueAsyncResult End(IAsyncResult result)
            {
                return AsyncResult.End<DequeueAsyncResult>(result);
            }
        }
    }
}
