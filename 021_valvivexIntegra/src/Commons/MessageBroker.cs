/*
 * Process-wide publish/subscribe hub. RegisterSubscriber adds each handler, with its subscriber
 * object, to one shared list under a lock. Publish runs on the caller's thread and invokes every
 * stored handler whose delegate can be cast to Action<T>.
 */
using System;
using System.Collections.Generic;
using valvivex.Integra.Messages.Markers;

namespace valvivex.Integra.Commons
{
    /// <summary>
    /// Consegna i messaggi pubblicati a ogni sottoscrittore registrato per il loro tipo.
    /// </summary>
    public class MessageBroker
    {
        private static readonly MessageBroker _instance = new MessageBroker();

        private readonly List<KeyValuePair<object, Delegate>> _subscribers = new List<KeyValuePair<object, Delegate>>();

        public static MessageBroker Instance
        {
            get { return _instance; }
        }

        public void RegisterSubscriber<T>(Action<T> action, object subscriber) where T : IBrokerMessage
        {
            lock (_subscribers)
            {
                _subscribers.Add(new KeyValuePair<object, Delegate>(subscriber, action));
            }
        }

        public void Publish<T>(T message) where T : IBrokerMessage
        {
            List<KeyValuePair<object, Delegate>> subscribers;
            lock (_subscribers)
            {
                // The snapshot lets handlers register new subscribers during delivery without
                // changing the list being enumerated, and no handler runs while the lock is held.
                subscribers = new List<KeyValuePair<object, Delegate>>(_subscribers);
            }

            foreach (var subscriber in subscribers)
            {
                // The match uses the T of the Publish call, so a message published through a
                // base-typed variable reaches only the handlers registered for that base type.
                var action = subscriber.Value as Action<T>;
                if (action != null)
                {
                    action(message);
                }
            }
        }
    }
}
