namespace valvivex.Integra.Connector
{
    using valvivex.Integra.Connector.localgateway;
    using System;
    using System.Collections.Generic;
    using System.Runtime.Serialization;
    using System.ServiceModel;
    using System.ServiceModel.Channels;
    using System.Threading;
    using System.Xml;
    using valvivex.Integra.Connector.Exceptions;
    using Utility;

    /// <summary>
    /// Estensione Helper per invio messaggi Connector
    /// </summary>
    public class SendHelper : CallbackHandler, IDisposable
    {
        //Action Sent to Gateway
        private const string SendActionName = "sendaction";

        //Action sent to Gateway for wait response 
        private const string SendAndWaitActionName = "sendandwaitaction";

        //Action received from Gateway 
        private const string OnSendActionReplyName = "onsendactionreply";

        //Action received from Gateway on a sendaction and wait
        private const string OnSendAndWaitActionReplyName = "onsendandwaitactionreply";

        /// <summary>
        /// _endpoint is the address the WCF channel connects to, and _realEndpoint is what travels
        /// in the integraEndpoint header. In direct mode both hold the constructor endpoint. In
        /// virtual-channel mode the channel targets a fixed vchannel address, and the real
        /// destination goes only in the header.
        /// </summary>
        private string _endpoint;
        private string _realEndpoint;
        private string _progIdMdrDispatcher;
        private bool _virtualChannelMode;
        private bool _disposeMdRDispatcher;
        /// <summary>
        /// One wait handle per outstanding message id. The completion callback sets it when a reply
        /// whose RelatesTo carries that id arrives. Add throws if the same id is already waiting.
        /// </summary>
        private Dictionary<Guid, ManualResetEvent> manualResetEvents = new Dictionary<Guid, ManualResetEvent>();

        #region [   Ctor Helper   ]

        /// <summary>
        /// Direct mode. The endpoint must be an absolute URI: net.pipe, net.tcp, or anything else,
        /// which is treated as HTTP.
        /// </summary>
        public SendHelper(string endpoint)
        {
            Initialize(endpoint, string.Empty, false, string.Empty);
        }

        /// <summary>
        /// Virtual-channel mode is selected by a progId other than string.Empty. The endpoint
        /// argument becomes the header value, not the connection address.
        /// </summary>
        public SendHelper(string progIdMdrDispatcher, bool disposeMdrDispatcher, string endpoint)
        {
            Initialize(string.Empty, progIdMdrDispatcher, disposeMdrDispatcher, endpoint);
        }

        #endregion

        #region [   Initialize   ]

        private void Initialize(string endpoint, string progIdMdRDispatcher, bool disposeMdrDispatcher, string remoteEndpoint)
        {
            // The mode depends only on comparison with string.Empty, so a null progId also selects
            // virtual-channel mode.
            _virtualChannelMode = (progIdMdRDispatcher != string.Empty);

            if (!_virtualChannelMode)
            {
                _endpoint = endpoint;
                _realEndpoint = endpoint;
            }
            else
            {
                // Fixed virtual channel address. The real target reaches the other side only
                // through the integraEndpoint header.
                _endpoint = "vchannel://localhost/MDRVCH";
                _realEndpoint = remoteEndpoint;
                _progIdMdrDispatcher = progIdMdRDispatcher;
                _disposeMdRDispatcher = disposeMdrDispatcher;
            }
        }

        #endregion

        #region [   Send Action   ]

        /// <summary>
        /// Invio messaggio senza dati
        /// </summary>
        /// <param name="action">Action Name</param>
        public void SendAction(string action)
        {
            object response = null;

            // A null body gives a message with an empty body, so only the headers identify the
            // action.
            this.SendAction(action, response);
        }

        /// <summary>
        /// Invio messaggio senza dati
        /// </summary>
        /// <param name="msgIn">Messaggio</param>
        public void SendAction(Message msgIn)
        {
            this.InternalSendAction(msgIn);
        }

        /// <summary>
        /// Invio messaggio con dati
        /// </summary>
        /// <param name="action">Action Name</param>
        /// <param name="body">Oggetto in input</param>
        public void SendAction(string action, object body)
        {
            // The SOAP action is always the generic sendaction. The caller's action name is
            // carried in the integraAction header added next.
            Message msg = System.ServiceModel.Channels.Message.CreateMessage(MessageVersion.Soap12WSAddressing10, SendHelper.SendActionName, body);

            // Adds the integra headers and a new MessageId to this message instance.
            this.CreateMessageHeaders(action, "SendAction", ref msg);

            this.InternalSendAction(msg);
        }

        /// <summary>
        /// Invio messaggio con dati XMLReader
        /// </summary>
        /// <param name="action">Action Name</param>
        /// <param name="body">Oggetto in input</param>
        public void SendAction(string action, XmlReader reader)
        {
            Message msg = System.ServiceModel.Channels.Message.CreateMessage(MessageVersion.Soap12WSAddressing10, SendHelper.SendActionName, reader);

            this.CreateMessageHeaders(action, "SendAction", ref msg);

            this.InternalSendAction(msg);
        }

        #endregion

        #region [   Send Action And Wait Response  ]

        /// <summary>
        /// Invio messaggio ed attesa risposta senza dati in input
        /// </summary>
        /// <param name="action">Action Name</param>
        public Message SendActionAndWaitResponse(Message msgIn)
        {
            // The caller's message is sent as is. No integra headers or MessageId are added, so it
            // must already carry a MessageId.
            return this.InternalSendActionAndWaitResponse(msgIn);
        }

        /// <summary>
        /// Invio messaggio ed attesa risposta senza dati in input
        /// </summary>
        /// <typeparam name="TResponse"></typeparam>
        /// <param name="action">Action Name</param>
        /// <param name="response">Tipo di ritorno</param>
        public void SendActionAndWaitResponse<TResponse>(string action, ref TResponse response)
        {
            object body = null;

            SendActionAndWaitResponse(action, body, ref response);
        }

        /// <summary>
        /// Invio messaggio ed attesa risposta senza dati in input
        /// </summary>
        /// <typeparam name="TResponse"></typeparam>
        /// <param name="action">Action Name</param>
        /// <param name="response">Tipo di ritorno</param>
        public void SendActionAndWaitResponse<TResponse>(Message msgIn, ref TResponse response)
        {
            Message result = InternalSendActionAndWaitResponse(msgIn);

            // A null reply, or one whose body was already read, leaves response untouched, so the
            // caller's initial value remains.
            if (result != null && result.State != MessageState.Read)
            {
                XmlDictionaryReader reader = result.GetReaderAtBodyContents();

                DataContractSerializer dataContractWcfSerializer = new DataContractSerializer(typeof(TResponse));

                try
                {
                    response = (TResponse)dataContractWcfSerializer.ReadObject(reader);
                }
                catch (SerializationException)
                {
                    // A body that does not match the TResponse data contract yields
                    // default(TResponse) instead of an exception.
                    response = default(TResponse);
                }
            }
        }

        /// <summary>
        /// Invio messaggio ed attesa risposta senza dati in input
        /// </summary>
        /// <param name="action">Action Name</param>
        /// <param name="reader">Xmlreader contenente il messaggio</param>
        /// <param name="response">Tipo di ritorno</param>
        public void SendActionAndWaitResponse(string action, XmlReader reader, ref string response)
        {
            Message msg = System.ServiceModel.Channels.Message.CreateMessage(MessageVersion.Soap12WSAddressing10, SendHelper.SendAndWaitActionName, reader);

            this.CreateMessageHeaders(action, "SendActionAndWaitResponse", ref msg);

            Message result = InternalSendActionAndWaitResponse(msg);

            if (result != null && result.State != MessageState.Read)
            {
                XmlDictionaryReader reader2 = result.GetReaderAtBodyContents();

                // Returns the first body element, markup included, as a string.
                response = reader2.ReadOuterXml();
            }
        }

        /// <summary>
        /// Invio messaggio ed attesa risposta con dati in input
        /// </summary>
        /// <typeparam name="TResponse"></typeparam>
        /// <param name="action">Action Name</param>
        /// <param name="body">Oggetto in input</param>
        /// <param name="response">Tipo di ritorno</param>
        public void SendActionAndWaitResponse<TResponse>(string action, object body, ref TResponse response)
        {
            Message msg = System.ServiceModel.Channels.Message.CreateMessage(MessageVersion.Soap12WSAddressing10, SendHelper.SendAndWaitActionName, body);

            this.CreateMessageHeaders(action, "SendActionAndWaitResponse", ref msg);

            Message result = InternalSendActionAndWaitResponse(msg);

            if (result != null && result.State != MessageState.Read)
            {
                XmlDictionaryReader reader = result.GetReaderAtBodyContents();

                DataContractSerializer dataContractWcfSerializer = new DataContractSerializer(typeof(TResponse));

                try
                {
                    response = (TResponse)dataContractWcfSerializer.ReadObject(reader);
                }
                catch (SerializationException)
                {
                    response = default(TResponse);
                }
            }
        }

        #endregion

        #region [   Callback Behaviors   ]
        /// <summary>
        /// Fault replies throw. Only replies with the onsendandwaitactionreply action are stored
        /// and signalled; any other action is dropped.
        /// </summary>
        public override void OnSendAction(Message response)
        {
            if (response.IsFault)
            {
                throw new IntegraException(IntegraException.ExceptionCode.INTBASE_00015);
            }

            if (response.Headers.Action == SendHelper.OnSendAndWaitActionReplyName)
            {
                base.OnSendAction(response);
            }
        }
        #endregion

        #region [   Helpers   ]

        /// <summary>
        /// Crea gli header del messaggio
        /// </summary>
        /// <param name="action">Action Name</param>
        /// <param name="method">Metodo HEADER integraMethod</param>
        /// <param name="msg">Messaggio ref</param>
        private void CreateMessageHeaders(string action, string method, ref Message msg)
        {
            // All three headers use an empty namespace.
            MessageHeader headerAction = MessageHeader.CreateHeader("integraAction", string.Empty, action);
            MessageHeader headerMethod = MessageHeader.CreateHeader("integraMethod", string.Empty, method);
            MessageHeader headerEndpoint = MessageHeader.CreateHeader("integraEndpoint", string.Empty, _realEndpoint);

            msg.Headers.Add(headerAction);
            msg.Headers.Add(headerMethod);
            msg.Headers.Add(headerEndpoint);

            // A fresh Guid per message. The wait path matches replies by finding this Guid in
            // RelatesTo.
            msg.Headers.MessageId = new UniqueId(Guid.NewGuid());
        }

        /// <summary>
        /// Invio messaggio 
        /// </summary>
        /// <param name="msgIn">Messaggio</param>
        private void InternalSendAction(Message msgIn)
        {
            IIntegraGatewayWCFChannel proxy = null;
            DuplexChannelFactory<IIntegraGatewayWCFChannel> factory = null;

            try
            {
                factory = this.GetChannel();
                // A new factory and channel are built for every call and closed on success.
                factory.Open();
                proxy = factory.CreateChannel();

                proxy.SendAction(msgIn);

                proxy.Close();
                factory.Close();
            }
            catch (Exception ex)
            {
                Logger.Current.Error(ex.Message, ex, 0);

                if (proxy != null)
                {
                    // Abort rather than Close, because Close on a faulted WCF channel or factory
                    // throws.
                    proxy.Abort();
                }
                
                if (factory != null)
                {
                    factory.Abort();
                }
                

                this.ProcessSendActionException(ex);
            }
        }

        /// <summary>
        /// Invio messaggio ed attesa risposta
        /// </summary>
        /// <param name="msgIn">Messaggio</param>
        private Message InternalSendActionAndWaitResponse(Message msgIn)
        {
            // The handler sets the wait handle for the id the callback reports.
            this.OnSendActionCompleta += SendHelper_OnSendActionCompleta; ;

            Guid messageId;
            // A MessageId that is not a Guid leaves messageId as Guid.Empty, so two such waits at
            // once collide on Add.
            msgIn.Headers.MessageId.TryGetGuid(out messageId);

            // Registered before sending, so a reply that arrives quickly finds its handle.
            manualResetEvents.Add(messageId, new ManualResetEvent(false));

            IIntegraGatewayWCFChannel proxy = null;
            DuplexChannelFactory<IIntegraGatewayWCFChannel> factory = null;
            bool replied = false;

            try
            {
                factory = this.GetChannel();
                factory.Open();
                proxy = factory.CreateChannel();

                proxy.SendAction(msgIn);

                // Waits at most 60 seconds. A timeout raises nothing: execution continues and
                // returns null.
                replied = manualResetEvents[messageId].WaitOne(TimeSpan.FromSeconds(60));


                proxy.Close();
                factory.Close();
            }
            catch (Exception ex)
            {
                if (proxy != null)
                {
                    proxy.Abort();
                }
                
                if (factory != null)
                {
                    factory.Abort();
                }
                
                this.ProcessSendActionException(ex);
            }

            manualResetEvents.Remove(messageId);

            // Response is the shared field last written by the callback. It is not looked up by
            // messageId.
            return replied ? this.Response : null;
        }

        /// <summary>
        /// Gestione Exception SendAction
        /// </summary>
        /// <param name="exc"></param>
        private void ProcessSendActionException(Exception exc)
        {
            Logger.Current.Error(exc.Message, exc, 0);

            // FindException returns the original exception when nothing matches, so the type check
            // that follows decides whether a match was found.
            var ex = Helper.FindException(typeof(System.ServiceModel.EndpointNotFoundException), exc);
            if (Helper.IsSubclass(typeof(System.ServiceModel.EndpointNotFoundException), ex.GetType()))
            {
                // An endpoint-not-found anywhere in the inner chain maps to INTBASE_00010. It is
                // tested first, so it wins when an IntegraException is also present.
                throw new IntegraException(exc, IntegraException.ExceptionCode.INTBASE_00010);
            }
            else
            {
                ex = Helper.FindException(typeof(IntegraException), exc);
                if (Helper.IsSubclass(typeof(IntegraException), ex.GetType()))
                {
                    // An IntegraException found in the chain is surfaced itself, keeping its own
                    // code.
                    throw ex;
                }
            }

            // Anything else is wrapped as INTBASE_00001, so this method never returns normally.
            throw new IntegraException(exc, IntegraException.ExceptionCode.INTBASE_00001);
        }

        /// <summary>
        /// Crea il canale in base alla configurazione gestita da Connector
        /// </summary>
        private DuplexChannelFactory<IIntegraGatewayWCFChannel> GetChannel()
        {
            DuplexChannelFactory<IIntegraGatewayWCFChannel> factory = null;

            if (!_virtualChannelMode)
            {
                factory = GetStandardChannel();
            }
            else
            {
                factory = this.GetCustomVCChannel();
            }

            return factory;
        }

        /// <summary>
        /// Crea il canale Duplex
        /// </summary>
        /// <returns></returns>
        private DuplexChannelFactory<IIntegraGatewayWCFChannel> GetCustomVCChannel()
        {
            valvivex.ServiceModel.Channels.VirtualChannel.VirtualChannelBinding customBinding = new valvivex.ServiceModel.Channels.VirtualChannel.VirtualChannelBinding();
            customBinding.MessageVersion = System.ServiceModel.Channels.MessageVersion.Soap12WSAddressing10;
            // Eight-hour close and receive timeouts replace the WCF defaults, so long-idle duplex
            // sessions are not torn down early.
            customBinding.CloseTimeout = new TimeSpan(8, 0, 0);
            customBinding.ReceiveTimeout = new TimeSpan(8, 0, 0);
            customBinding.ProgId = _progIdMdrDispatcher;
            // The binding takes Release as the text "true" or "false".
            customBinding.Release = _disposeMdRDispatcher ? "true" : "false";
            // InstanceContext(this) makes this instance the callback target, so replies come back
            // through its OnSendAction overrides.
            return new DuplexChannelFactory<IIntegraGatewayWCFChannel>(new InstanceContext(this), customBinding, new EndpointAddress(_endpoint));
        }

        /// <summary>
        /// Crea il canale con binding Nett.Pipe o Tcp o HTTP
        /// </summary>
        /// <returns></returns>
        private DuplexChannelFactory<IIntegraGatewayWCFChannel> GetStandardChannel()
        {
            var uri = new Uri(_endpoint);

            System.ServiceModel.Channels.Binding binding = null;
            // Uri lowercases the scheme, so the exact match holds. Any other scheme, including
            // https, gets WSDualHttpBinding, the HTTP binding that carries the callback. A relative
            // or malformed endpoint throws UriFormatException.
            if (uri.Scheme == "net.pipe")
            {
                // Named pipes are used without transport security.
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

            CustomBinding customBinding = new CustomBinding(binding);

            // Only the pipe and TCP bindings carry a binary encoder. For HTTP nothing is found and
            // the text encoder keeps its own version, which is already Soap12WSAddressing10.
            var messageEncodingBindingElement = customBinding.Elements.Find<BinaryMessageEncodingBindingElement>();

            if (messageEncodingBindingElement != null)
            {
                // Matches the Soap12WSAddressing10 version used to build outgoing messages.
                messageEncodingBindingElement.MessageVersion = MessageVersion.Soap12WSAddressing10;
            }

            customBinding.CloseTimeout = new TimeSpan(8, 0, 0);
            customBinding.ReceiveTimeout = new TimeSpan(8, 0, 0);

            return new DuplexChannelFactory<IIntegraGatewayWCFChannel>(new InstanceContext(this), customBinding, new EndpointAddress(_endpoint));
        }

        private void SendHelper_OnSendActionCompleta(Guid messageId)
        {
            // Replies whose id is not waited on here, for example after a timeout removed it, are
            // ignored.
            if (manualResetEvents.ContainsKey(messageId))
            {
                manualResetEvents[messageId].Set();
            }
        }
        #endregion

        #region [   IDisposable   ]

        public void Dispose()
        {

        }

        #endregion
    }
}
