/*
 * Receives gateway callbacks on a duplex channel. Every callback operation funnels into
 * InternalProcess, which keeps a readable copy of the incoming message in Response. It then raises
 * OnSendActionCompleta with the id found in the message's RelatesTo header, so a sender waiting on
 * that id can be woken.
 */
namespace valvivex.Integra.Connector
{
    using System;
    using System.ServiceModel;
    using System.ServiceModel.Channels;
    using System.Xml;
    using valvivex.Integra.Connector.localgateway;

    /// <summary>
    /// Reentrant concurrency lets a callback be dispatched while an outgoing call on the same
    /// instance is still in progress.
    /// </summary>
    [CallbackBehavior(IncludeExceptionDetailInFaults = true,
        UseSynchronizationContext = true,
        ValidateMustUnderstand = true,
        ConcurrencyMode = ConcurrencyMode.Reentrant)]
    public class CallbackHandler : IIntegraGatewayWCFCallback
    {
        public object ResponseObject;
        public XmlDictionaryReader ResponseXmlReader;
        public Message Response;
        private Type t;

        public delegate void OnSendActionCompletaCompletaHandler(Guid messageId);
        public event OnSendActionCompletaCompletaHandler OnSendActionCompleta;

        public CallbackHandler() { }

        public CallbackHandler(Type responseType)
        {
            this.t = responseType;
        }

        public virtual void OnSendAction(Message response)
        {
            this.InternalProcess(response);
        }

        public void OnSendActionAndWait(Message response)
        {
            this.InternalProcess(response);
        }

        public void OnUnhandledSendActionAndWait(Message response)
        {
            this.InternalProcess(response);
        }

        private void InternalProcess(Message response)
        {
            // A message body can be read only once, so the whole message is buffered and a fresh
            // copy is kept in Response for whoever reads the reply later.
            MessageBuffer buffer = response.CreateBufferedCopy(int.MaxValue);
            response.Close();
            this.Response = buffer.CreateMessage();
            buffer.Close();

            Guid messageId;
            // The event fires only when a handler is attached and RelatesTo holds a GUID-based id;
            // otherwise the reply is stored but nobody is notified.
            if (this.OnSendActionCompleta != null && this.Response.Headers.RelatesTo != null && this.Response.Headers.RelatesTo.TryGetGuid(out messageId))
            {
                this.OnSendActionCompleta(messageId);
            }
        }
    }
}
