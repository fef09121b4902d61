using System;
using System.ServiceModel;
using System.ServiceModel.Channels;
using valvivex.Integra.Common;
using valvivex.Integra.Controllers;

namespace valvivex.Integra.Gateway
{
    /// <summary>
    /// Servizio del gateway: legge integraAction, la esegue con il Dispatcher e risponde sul canale
    /// di callback ("onsendactionreply" a "sendaction", "onsendandwaitactionreply" a
    /// "sendandwaitaction") con RelatesTo = MessageId della richiesta. Un'azione senza handler o
    /// fallita riceve un SOAP fault con la stessa Action e lo stesso RelatesTo.
    /// </summary>
    [ServiceBehavior(InstanceContextMode = InstanceContextMode.PerCall, ConcurrencyMode = ConcurrencyMode.Multiple)]
    public class IntegraGatewayWCF : IIntegraGatewayWCF
    {
        public const string SendActionName = "sendaction";
        public const string SendAndWaitActionName = "sendandwaitaction";
        public const string OnSendActionReplyName = "onsendactionreply";
        public const string OnSendAndWaitActionReplyName = "onsendandwaitactionreply";

        // Codice del fault con il namespace esplicito: Mono scrive CreateSenderFaultCode senza
        // prefisso ("Sender" invece di "s:Sender") e il fault non si rilegge.
        private const string SoapEnvelopeNamespace = "http://www.w3.org/2003/05/soap-envelope";

        public void SendAction(Message request)
        {
            var callback = OperationContext.Current.GetCallbackChannel<IIntegraGatewayWCFCallback>();
            var wait = request.Headers.Action == SendAndWaitActionName;
            var replyAction = wait ? OnSendAndWaitActionReplyName : OnSendActionReplyName;

            Message reply;
            try
            {
                var action = request.Headers.GetHeader<string>("integraAction", string.Empty);
                var result = Dispatcher.SendAction(action, request);
                reply = Message.CreateMessage(request.Version, replyAction, result);
            }
            catch (Exception ex)
            {
                IntegraLogger.Current.Error(ex.Message, ex);
                reply = Message.CreateMessage(request.Version, MessageFault.CreateFault(new FaultCode("Sender", SoapEnvelopeNamespace), ex.Message), replyAction);
            }
            reply.Headers.RelatesTo = request.Headers.MessageId;

            try
            {
                if (wait)
                {
                    callback.OnSendActionAndWait(reply);
                }
                else
                {
                    callback.OnSendAction(reply);
                }
            }
            catch (Exception ex)
            {
                // Il client di "sendaction" chiude il canale subito dopo l'invio.
                IntegraLogger.Current.Error(ex.Message, ex);
            }
        }

        /// <summary>
        /// ServiceHost del gateway all'endpoint dato, con il binding che il connettore sceglie per
        /// lo stesso schema (net.pipe senza sicurezza, net.tcp, altrimenti http duale) e l'encoder
        /// binario in Soap12WSAddressing10.
        /// </summary>
        public static ServiceHost CreateServiceHost(string endpoint)
        {
            var uri = new Uri(endpoint);
            Binding binding;
            if (uri.Scheme == "net.pipe")
            {
                binding = new NetNamedPipeBinding(NetNamedPipeSecurityMode.None);
            }
            else if (uri.Scheme == "net.tcp")
            {
                binding = new NetTcpBinding();
            }
            else
            {
                binding = new WSDualHttpBinding();
            }

            var customBinding = new CustomBinding(binding);
            var encoder = customBinding.Elements.Find<BinaryMessageEncodingBindingElement>();
            if (encoder != null)
            {
                encoder.MessageVersion = MessageVersion.Soap12WSAddressing10;
            }

            var host = new ServiceHost(typeof(IntegraGatewayWCF));
            host.AddServiceEndpoint(typeof(IIntegraGatewayWCF), customBinding, uri);
            return host;
        }
    }
}
