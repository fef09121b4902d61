/*
 * Shared core of the client and listener channels. It wraps each outgoing WCF message as escaped
 * text inside a componentRequest XML envelope, writes it as UTF-16 over an IVirtualChannel, and
 * turns replies back into messages. Replies come in two ways: pushed by the inner channel's
 * OnDataReceived event, which queues parsed messages in MessageQueue and signals WaitForResponse,
 * or pulled synchronously by ReceiveResponse. Each send and each receive runs under a fresh trace
 * activity id that is restored afterwards. OnOpen must run before data can arrive, since it
 * subscribes to the event and then opens the inner channel.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Runtime.InteropServices;
using System.Security;
using System.ServiceModel.Channels;
using System.Text;
using System.Threading;
using System.Xml;
using System.Xml.Linq;
using valvivex.ServiceModel.Channels.VirtualChannel.Description;
using valvivex.ServiceModel.Channels.VirtualChannel.Diagnostics;
using valvivex.ServiceModel.Channels.VirtualChannel.Protocol;
using System.ServiceModel;

namespace valvivex.ServiceModel.Channels.VirtualChannel
{
    internal abstract class VirtualChannelBase : ChannelBase
    {
        private readonly EndpointAddress _address;
        private readonly MessageEncoder _messageEncoder;

        // Diagnostics
        private readonly VirtualChannelTraceSource _messageSource; // field  
        private readonly VirtualChannelTraceSource _traceSource; // field
        /// <summary>
        /// Signalled whenever data arrives and reset just before each send, so WaitForResponse only
        /// sees data that came after that send.
        /// </summary>
        private readonly ManualResetEvent sync = new ManualResetEvent(false);
        /// <summary>
        /// True while a WaitForResponse call is blocked, so a second caller returns false at once
        /// instead of waiting too.
        /// </summary>
        private bool _syncResponse;

        //Inner vchannel object
        private IVirtualChannel _vchannel;

        private const int MaxSizeOfHeaders = 4096;

        protected VirtualChannelBase(MessageEncoderFactory encoderFactory, EndpointAddress address,
            ChannelManagerBase parent, string componentProgId, string release) : base(parent)
        {
            // The trace sources use the standard WCF source names, so configuration that listens
            // to System.ServiceModel and its message logging also receives these traces.
            _traceSource = new VirtualChannelTraceSource("System.ServiceModel", SourceLevels.ActivityTracing);
            _messageSource = new VirtualChannelTraceSource("System.ServiceModel.MessageLogging",
                SourceLevels.ActivityTracing);
            _address = address;
            // A session encoder is created; within this class only its MessageVersion is read,
            // when replies are parsed.
            _messageEncoder = encoderFactory.CreateSessionEncoder();
            Release = release;
            ComponentProgId = componentProgId;
            // Queue that the data-received handler fills with parsed replies, exposed to derived
            // classes.
            this.MessageQueue = new InputQueue<Message>();
        }

        protected InputQueue<Message> MessageQueue { get; set; }
        private string ComponentProgId { get; set; }
        private string Release { get; set; }

        public EndpointAddress RemoteAddress
        {
            get { return _address; }
        }

        //Inner custom virtualChannel
        internal IVirtualChannel InnerChannel
        {
            get
            {
                //Verifica que exista un canal y crea el default en el caso de no indicarse ninguno externamente
                if (_vchannel == null)
                {
                    _vchannel = new VirtualChannelAPI(_address.Uri.Segments[_address.Uri.Segments.Length - 1]);
                }
                return _vchannel;
            }
            // Setting null makes the next read of the property build a fresh default channel; the
            // factory and listener assign their CustomChannel here, which may be null.
            set { _vchannel = value; }
        }

        protected MessageEncoder MessageEncoder
        {
            get { return _messageEncoder; }
        }

        protected VirtualChannelTraceSource TraceSource
        {
            get { return _traceSource; }
        }

        protected VirtualChannelTraceSource MessageSource
        {
            get { return _messageSource; }
        }

        /// <summary>
        /// Raw text of the most recent data event, stored before parsing so it is there even when
        /// parsing fails.
        /// </summary>
        protected string LastReadedData { get; set; }

        
        #region CommunicationObject 

        protected override void OnOpen(TimeSpan timeout)
        {
            // Subscribing before Open matters for VirtualChannelAPI, whose polling timer starts
            // inside Open and can raise the event on its first tick.
            InnerChannel.OnDataReceived += InnerChannel_OnDataReceived;
            
            InnerChannel.Open();
        }


        protected override void OnClose(TimeSpan timeout)
        {
            // Reading InnerChannel here creates a default channel if none was set; closing that
            // VirtualChannelAPI does nothing because it was never opened. Setting null afterwards
            // makes a later access build a new channel instead of reusing the closed one.
            InnerChannel.Close();
            InnerChannel = null;           
        }



        protected override void OnAbort()
        {
            // Uses the field instead of the property, so aborting never creates a default channel
            // just to close it.
            if (_vchannel != null)
            {
                _vchannel.OnDataReceived -= InnerChannel_OnDataReceived;
                _vchannel.Close();
            }
            InnerChannel = null;
        }

        protected override void OnEndClose(IAsyncResult result)
        {
            throw new NotImplementedException();
        }

        protected override IAsyncResult OnBeginClose(TimeSpan timeout, AsyncCallback callback, object state)
        {
            throw new NotImplementedException();
        }

        protected override IAsyncResult OnBeginOpen(TimeSpan timeout, AsyncCallback callback, object state)
        {
            throw new NotImplementedException();
        }

        protected override void OnEndOpen(IAsyncResult result)
        {
            throw new NotImplementedException();
        }

        #endregion

        protected void InternalSendRequest(Message message, TimeSpan timeout)
        {
            // Saves the caller's activity id so the finally block can restore it after tracing
            // under a new one.
            var oldId = Trace.CorrelationManager.ActivityId;
            var newId = Guid.NewGuid();

            // A random number tags the trace events of this send.
            int messageNumber = new Random().Next(0, int.MaxValue);
            Trace.CorrelationManager.ActivityId = newId;
            TraceSource.TraceEvent(System.Diagnostics.TraceEventType.Start, messageNumber, "Sending message '{0}' with action '{1}'",
                message.Headers.MessageId, message.Headers.Action);
            TraceSource.TraceEvent(System.Diagnostics.TraceEventType.Information, messageNumber,
                "Sending message '{0}' with action '{1}'", message.Headers.MessageId, message.Headers.Action);
            var vchannelResponseMessage = WriteMessage(message);
            byte[] data = Encoding.Unicode.GetBytes(vchannelResponseMessage + " ");

            try
            {
                // Reset must come before Write: a reply that arrives after the write sets the
                // event, and resetting afterwards could erase that signal before WaitForResponse
                // sees it.
                sync.Reset();
                InnerChannel.Write(data);

            }
            catch (Exception ex)
            {
                Trace.CorrelationManager.ActivityId = newId;
                TraceSource.TraceEvent(System.Diagnostics.TraceEventType.Error, messageNumber, ex.ToString());
                throw;
            }
            finally
            {
                messageNumber--;
                TraceSource.TraceEvent(System.Diagnostics.TraceEventType.Stop, messageNumber);
                // Restored in finally, so the caller's activity id comes back on both success and
                // failure.
                Trace.CorrelationManager.ActivityId = oldId;
            }
        }

        protected Message InternalReceiveResponse(TimeSpan timeout)
        {
            var oldId = Trace.CorrelationManager.ActivityId;
            var newId = Guid.NewGuid();

            int messageNumber = new Random().Next(0, int.MaxValue);
            Trace.CorrelationManager.ActivityId = newId;
            TraceSource.TraceEvent(System.Diagnostics.TraceEventType.Start, messageNumber, "Receiving message");
            try
            {
                // The timeout is passed to the inner channel as is; VirtualChannelAPI uses only
                // its Milliseconds component.
                string content = InnerChannel.Read(timeout);
                // ReadMessage returns null when the text cannot be parsed, so a receive can yield
                // null instead of throwing.
                return ReadMessage(content);
            }
            catch (Exception ex)
            {
                Trace.CorrelationManager.ActivityId = newId;
                TraceSource.TraceEvent(System.Diagnostics.TraceEventType.Error, messageNumber, ex.ToString());
                throw;
            }
            finally
            {
                messageNumber--;
                TraceSource.TraceEvent(System.Diagnostics.TraceEventType.Stop, messageNumber);
                Trace.CorrelationManager.ActivityId = oldId;
            }
        }

        internal Message ReceiveResponse(TimeSpan timeout)
        {
            return InternalReceiveResponse(timeout);
        }

        internal void SendRequest(Message message, TimeSpan timeout)
        {
            InternalSendRequest(message, timeout);
        }

        protected Message ReadMessage(string vchannelResponseMessage)
        {
            try
            {
                // The reply must be an XML document whose root has a child named body, and the
                // first node of that child holds the message. Example: parsing turns the text into
                // <s:Envelope...>, FirstNode.ToString escapes it again to &lt;s:Envelope...&gt;,
                // and HtmlDecode restores <s:Envelope...>, the markup WriteMessage stored as text.
                var xelement = XElement.Parse(vchannelResponseMessage, LoadOptions.PreserveWhitespace);
                var bodyNode = xelement.Element("body");
                // A missing body element throws into the catch below, which turns it into a null
                // result.
                if (bodyNode == null)
                {
                    throw new Exception("Nessun messaggio trovato");
                }
                // An empty body has no FirstNode; the resulting exception also lands in the catch
                // and gives a null return.
                string sXmlMessage = bodyNode.FirstNode.ToString();
                sXmlMessage = System.Web.HttpUtility.HtmlDecode(sXmlMessage);
                byte[] bXmlMessage = Encoding.UTF8.GetBytes(sXmlMessage);
                try
                {
                    // A failure in message logging must not stop parsing, so any exception from
                    // tracing is swallowed.
                    MessageSource.TraceData(System.Diagnostics.TraceEventType.Information, 1, sXmlMessage);
                }
                catch
                {
                }

                var reader = XmlDictionaryReader.CreateTextReader(bXmlMessage, XmlDictionaryReaderQuotas.Max);
                var Message = System.ServiceModel.Channels.Message.CreateMessage(reader, Int32.MaxValue,
                    _messageEncoder.MessageVersion);
                //Me quedo con el Buffer para que no se cierre cuando cierre el mensaje en un using o llamada explicita, para que así no me tire excepciones por parte del MessageBuffer en el CreateMessage posterior
                var buffer = Message.CreateBufferedCopy(Int32.MaxValue);
                //Hago el close más arriba para que no genere problemas con clonados de mensajes para loguear hacer luego del ReadMessage
                Message.Close();

                return buffer.CreateMessage();
            }
            catch (Exception ex)
            {
                // Any parse failure is traced and returned to callers as null instead of being
                // rethrown.
                TraceSource.TraceEvent(System.Diagnostics.TraceEventType.Error, 0, ex.ToString());
                return null;
            }
        }

        /// <summary>
        /// Builds a componentRequest envelope with header/component(progID, release) and the
        /// message as escaped text in body; on failure the error is traced and rethrown.
        /// </summary>
        protected string WriteMessage(Message message)
        {
            try
            {
                // The message's text form goes into body as escaped text, not as child elements;
                // ReadMessage undoes the escaping.
                string sXmlMessage = message.ToString();
                //manual
                var body = new XDocument(new XDeclaration("1.0", "utf-16", "yes"),
                    new object[]
                    {
                        new XElement("componentRequest",
                            new XElement("header", new XElement("component",
                                new XAttribute("progID", ComponentProgId),
                                new XAttribute("release", Release))),
                            new XElement("body", sXmlMessage))
                        }
                        );
                // Output goes to a StringBuilder, so the result is a .NET string; the declaration
                // built above is left out by OmitXmlDeclaration, and the output is indented.
                var xmlws = new XmlWriterSettings();
                xmlws.Encoding = new UnicodeEncoding();
                xmlws.ConformanceLevel = ConformanceLevel.Document;
                xmlws.OmitXmlDeclaration = true; //sin esto se rompe vchannel :S
                xmlws.Indent = true;

                var sb = new StringBuilder();
                using (var xmlwriter = XmlWriter.Create(sb, xmlws))
                {
                    body.Save(xmlwriter);
                }
                return sb.ToString();
            }
            catch (Exception ex)
            {
                TraceSource.TraceEvent(System.Diagnostics.TraceEventType.Error, 0, ex.ToString());
                throw;
            }
        }

        /// <summary>
        /// Runs on the thread that raises the inner event, which for VirtualChannelAPI is a timer
        /// thread. The wait handle is set before parsing, so WaitForResponse returns even when the
        /// data cannot be parsed, and only parsed messages are queued.
        /// </summary>
        private void InnerChannel_OnDataReceived(object sender, Protocol.DataReceivedEventArgs e)
        {
            LastReadedData = e.Data;
            sync.Set();
            var response = ReadMessage(e.Data);
            if (response != null)
            {
                MessageQueue.EnqueueAndDispatch(response);
            }
        }

        /// <summary>
        /// Returns true when data arrived within the timeout. Only one caller waits at a time:
        /// while a wait is in progress, another call returns false at once. Example: two threads
        /// each call with 5 seconds; the second gets false immediately while the first blocks for
        /// up to 5 seconds.
        /// </summary>
        public bool WaitForResponse(TimeSpan timeout)
        {
            bool gotResponse = false;
            if (!_syncResponse)
            {
                _syncResponse = true;
                gotResponse = sync.WaitOne(timeout);
                _syncResponse = false;
            }
            return gotResponse;
        }
    }
}
