using valvivex.Integra.Connector.Utility;
using System;
using System.Collections.Specialized;
using System.ServiceModel;
using System.ServiceModel.Channels;
using System.Xml;
using System.Xml.Serialization;

namespace valvivex.Integra.Connector
{
    /// <summary>
    /// Classe base per Dispatcher di tipo MdR
    /// </summary>
    public abstract class BaseMdrDispatcher : IMdrDispatcher
    {
        protected RemoteHostAgent _agent;

        /// <summary>
        /// Takes a SOAP request as a string and returns the SOAP reply as a string.
        /// </summary>
        public virtual string ExecuteCommand(string request)
        {
            // Legge il messaggio ricevuto dall'applicazione esterna
            var message = MdrHelper.ReadMessage(request);
            // Definizione messaggio da restituire all'applicazione esterna
            Message retMessage = null;
            // Stringa di ritorno all'applicazione
            var retString = string.Empty;

            // MessageHeaders.GetHeader throws when a header with this name and empty namespace is
            // missing, so all three headers are required even where unused.
            var action = message.Headers.GetHeader<string>("integraAction", "");
            var method = message.Headers.GetHeader<string>("integraMethod", "");
            var endpoint = message.Headers.GetHeader<string>("integraEndpoint", "");

            // A new agent is built for every request and pointed at the endpoint carried in the
            // message, so _agent reflects only the latest request. The header must hold an
            // absolute URI or the Uri constructor throws.
            _agent = new RemoteHostAgent(new Uri(endpoint));

            // The action is matched case-insensitively. Only start and stop are handled here;
            // everything else is forwarded to the host.
            switch (action.ToLower())
            {
                case "app/starthost":
                    var resStart = _agent.Start();
                    // The reply carries the start result as body, the request's MessageId as
                    // RelatesTo and the anonymous To address, so the caller can pair it with its
                    // request. The stop and wait branches build the same shape.
                    retMessage = Message.CreateMessage(MessageVersion.Soap12WSAddressing10, "onsendandwaitactionreply", resStart);
                    retMessage.Headers.Add(MessageHeader.CreateHeader("integraRelatesTo", "", action));
                    retMessage.Headers.To = new Uri("http://www.w3.org/2005/08/addressing/anonymous");
                    retMessage.Headers.RelatesTo = message.Headers.MessageId;
                    var context = new StringDictionary();
                    context.Add("SessionId", Guid.NewGuid().ToString());
                    context.Add("Channel", "FileSystem");
                    // This runs after the start reply is built. The host receives a fresh session
                    // id and the "FileSystem" channel on every start.
                    _agent.SendAction("AISConnector/SetContext", context);
                    break;
                case "app/stophost":
                    var resStop = _agent.Stop();
                    retMessage = Message.CreateMessage(MessageVersion.Soap12WSAddressing10, "onsendandwaitactionreply", resStop);
                    retMessage.Headers.Add(MessageHeader.CreateHeader("integraRelatesTo", "", action));
                    retMessage.Headers.To = new Uri("http://www.w3.org/2005/08/addressing/anonymous");
                    retMessage.Headers.RelatesTo = message.Headers.MessageId;
                    break;
                default:
                    // Trasforma il body del messaggio per recuperare l'XML di descrizione del servizio
                    var reader = message.GetReaderAtBodyContents();
                    // Only the exact, case-sensitive method "SendAction" is fire-and-forget. Any
                    // other value, including empty, blocks until the host replies.
                    if (method == "SendAction")
                    {
                        // Invia il comando all'host
                        _agent.SendAction(action, reader);
                        // Crea un messaggio standard di risposta
                        retMessage = Message.CreateMessage(MessageVersion.Soap12WSAddressing10, action);
                    }
                    else
                    {
                        // Invia il comando all'host e rimane in attesa della risposta (sincrono)
                        var response = string.Empty;
                        _agent.SendActionAndWaitResponse(action, reader, ref response);
                        // Trasforma la risposta in un XmlReader
                        var reader2 = MdrHelper.CreateXmlReader(response);
                        retMessage = Message.CreateMessage(MessageVersion.Soap12WSAddressing10, "onsendandwaitactionreply", reader2);
                        retMessage.Headers.Add(MessageHeader.CreateHeader("integraRelatesTo", "", action));
                        retMessage.Headers.To = new Uri("http://www.w3.org/2005/08/addressing/anonymous");
                        retMessage.Headers.RelatesTo = message.Headers.MessageId;
                    }
                    break;
            }

            // Crea la stringa di risposta con il messaggio appena creato
            if (retMessage != null)
            {
                retString = MdrHelper.WriteMessage(retMessage);
            }

            // Restituisce il messaggio SOAP all'applicazione richiedente
            return retString;
        }
    }
}
