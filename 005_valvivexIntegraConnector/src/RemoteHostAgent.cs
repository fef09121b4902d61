using valvivex.Integra.Connector.Exceptions;
using valvivex.Integra.Connector.Utility;
using System;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using System.Text;
using System.Threading;
using System.Web;
using System.Xml;
using valvivex.Integra.Connector.Context;

namespace valvivex.Integra.Connector
{
    /// <summary>
    /// Agente per la connessione a processi Host di tipo Windows Forms
    /// o Windows Service.
    /// </summary>
    public class RemoteHostAgent
    {
        private static AutoResetEvent _searchEvent = new AutoResetEvent(false);
        private const int DefaultConnectorDelay = 4000;
        private const string DiscoveryEnabled = "1";
        private SendHelper _sender;
        private string _serviceEndpoint;
        private string _projectName;
        private string _projectIdentifier;
        private string _hostName;
        private string _hostPath;
        private bool _isMdr;
        private bool _handleDiscovery;
        private int _handleDiscoveryTimeout;
        private int _connectorDelay;

        /// <summary>
        /// Proprietà per la risoluzione del componente SendHelper
        /// utilizzato per l'invio verso la porta di ricezione del connettore.
        /// </summary>
        protected SendHelper Sender
        {
            get
            {
                // The sender is recreated on next access if it was set to null.
                if (_sender == null)
                {
                    _sender = CreateSender();
                }
                return _sender;
            }
            set
            {
                _sender = value;
            }
        }

        /// <summary>
        /// Crea una nuova istanza del RemoteHostAgent.
        /// </summary>
        /// <param name="serviceEndpoint">Endpoint utilizzato per la comunicazione con l'applicazione Host.</param>
        public RemoteHostAgent(Uri serviceEndpoint = null)
        {
            // Context values are copied once here; later changes to ConnectorContext.Current do
            // not affect this agent.
            var context = ConnectorContext.Current;

            _serviceEndpoint = serviceEndpoint?.OriginalString;
            _projectName = context.ProjectName;
            _projectIdentifier = context.ProjectIdentifier;
            _hostName = context.HostName;
            _hostPath = context.HostPath;
            _isMdr = context.IsMdR;
            _handleDiscovery = true;
            _handleDiscoveryTimeout = 30000;
            _connectorDelay = DefaultConnectorDelay;

            Initialize(context.AppCode);
        }

        /// <summary>
        /// Inizializza i componenti necessari all'instanza.
        /// </summary>
        /// <param name="appCode">Codice dell'utenza utilizzata per la comunicazione.</param>
        private void Initialize(string appCode)
        {
            //Imposta l'endpoint del componente RemoteHost
            this.SetServiceEndpoint(appCode);
            // CreateSender throws here when neither a constructor endpoint nor an app code was
            // supplied, so such an agent can never be constructed.
            _sender = CreateSender();
        }

        /// <summary>
        /// Avvia l'applicazione host.
        /// </summary>
        /// <returns>Se viene avviato ritorna vero, altrimenti falso.</returns>
        public bool Start()
        {
            return Start(_serviceEndpoint);
        }

        /// <summary>
        /// Avvia l'applicazione Host.
        /// </summary>
        /// <param name="arguments">Parametri passati come argomenti della chiamata.</param>
        /// <returns>Se viene avviato ritorna vero, altrimenti falso.</returns>
        private bool Start(string arguments)
        {
            // Outside MdR the host process is checked and launched locally. In MdR the start is
            // delegated to the dispatcher as "App/StartHost" with the endpoint as body.
            if (!_isMdr)
            {
                //Recupera tutti i processi applicativi attualmente avviati
                var processes = Process.GetProcessesByName(_hostName);

                //Controlla se l'Host è attualmente in esecuzione
                bool isRunning = false;
                // A host counts as running only if a process with the host name has the endpoint
                // as command-line element 1. With a null endpoint nothing matches, so a new
                // process is always launched.
                if (arguments != null)
                {
                    foreach (var process in processes)
                    {
                        var cmdLine = process.GetCommandLine();
                        if (cmdLine.Length > 1)
                        {
                            if(cmdLine[1] == arguments)
                            {
                                isRunning = true;
                            }
                        }
                    }
                }

                if (!isRunning)
                {
                    // If no host path was set, this falls back to the folder of the executing
                    // assembly.
                    var hostPath = String.IsNullOrEmpty(_hostPath) ? Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location) : _hostPath;
                    Logger.Current.Info("Starting Process " + _hostName + ".exe - Path: " + hostPath);
                    var appPath = Path.Combine(hostPath, _hostName + ".exe");
                    try
                    {
                        //Avvia l'applicazione Host
                        var proc = new Process()
                        {
                            EnableRaisingEvents = false,
                            StartInfo =
                                {
                                    FileName = appPath
                                }
                        };

                        if (arguments != null)
                        {
                            proc.StartInfo.Arguments = arguments;
                        }

                        proc.StartInfo.UseShellExecute = true;
                        proc.Start();
                        // WaitForInputIdle throws for a process without a message loop; that
                        // surfaces below as a ConnectorException.
                        proc.WaitForInputIdle();
                        if (_handleDiscovery)
                        {
                            //Effettua la discovery dell'applicazione
                            var endpoint = Convert.ToBase64String(Encoding.UTF8.GetBytes(NormalizedEndpoint(_serviceEndpoint)));
                            DiscoveryHandle h = new DiscoveryHandle();
                            h.EndSearch += Discovery_EndSearch;
                            // This blocks for up to _handleDiscoveryTimeout. Start returns true
                            // whether the section was found or not.
                            h.AsyncSearch(proc.Id, HandleType.Section,
                                "\\BaseNamedObjects\\net.pipe:E" + endpoint,
                                _handleDiscoveryTimeout);
                        }
                        else
                        {
                            //Attende la chiusura del connettore
                            Thread.Sleep(_connectorDelay);
                        }

                    }
                    catch (Exception ex)
                    {
                        Logger.Current.Error(ex);
                        // Any failure while launching or discovering is wrapped with code
                        // INTCONNECTOR_02000 and the project name.
                        throw new ConnectorException(ex, ConnectorException.ExceptionCode.INTCONNECTOR_02000, _projectName);
                    }
                }
            }
            else
            {
                Sender.SendAction("App/StartHost", arguments);
            }
            return true;
        }

        private string NormalizedEndpoint(string endpoint)
        {
            var endpointChecked = string.Empty;
            try
            {
                endpoint = Uri.UnescapeDataString(endpoint);
                endpoint = endpoint.Replace("%20", " ");
                var splitted = endpoint.Replace("localhost", "+").Split('+');
                if (splitted.Length == 2)
                {
                    endpointChecked = splitted[0] + '+';
                    endpointChecked += splitted[1].ToUpper();
                    if (!endpoint.EndsWith("/")) endpointChecked += "/";
                }
            }
            catch { }
            return endpointChecked;
        }

        private void Discovery_EndSearch(bool found)
        { 
        }

        /// <summary>
        /// Arresta l'applicazione host.
        /// </summary>
        /// <returns>Se viene arrestato ritorna vero, altrimenti falso.</returns>
        public bool Stop()
        {
            return Stop(_serviceEndpoint);
        }

        /// <summary>
        /// Arresta l'applicazione Host.
        /// </summary>
        /// <param name="arguments">Parametri passati come argomenti della chiamata.</param>
        /// <returns>Se viene arrestata ritorna vero, altrimenti falso.</returns>
        private bool Stop(string arguments)
        {
            // Every process with the host name whose command-line element 1 equals the endpoint is
            // killed and awaited. With a null endpoint all of them are. Per-process failures are
            // logged and skipped, and true is always returned.
            if (!_isMdr)
            {
                //Recupera tutti i processi applicativi attualmente avviati
                var processes = Process.GetProcessesByName(_hostName);
                foreach (var process in processes)
                {
                    try
                    {
                        //Controlla se l'Host è attualmente in esecuzione
                        if (arguments != null)
                        {
                            var cmdLine = process.GetCommandLine();
                            if (cmdLine.Length > 1)
                            {
                                if (cmdLine[1] == arguments)
                                {
                                    process.Kill();
                                    process.WaitForExit();
                                }
                            }
                        }
                        else
                        {
                            process.Kill();
                            process.WaitForExit();
                        }
                    }
                    catch (Exception ex)
                    {
                        Logger.Current.Error(ex);
                    }
                }
            }
            else
            {
                Sender.SendAction("App/StopHost", arguments);
            }
            return true;
        }

        /// <summary>
        /// Crea il componente utilizzato per l'invio di messaggi.
        /// </summary>
        /// <returns>Componente utilizzato per l'invio di messaggi</returns>
        private SendHelper CreateSender()
        {
            if (string.IsNullOrWhiteSpace(_serviceEndpoint))
            {
                throw new NullReferenceException("Impostare l'endpoint");
            }

            if (!_isMdr)
            {
                return new SendHelper(_serviceEndpoint);
            }
            else
            {
                // In MdR, messages go through the COM dispatcher. For project "Proj" its ProgID is
                // "valvivex.Proj.Connector.MdRDispatcher".
                return new SendHelper(GetComponentProgId(), false, _serviceEndpoint);
            }
        }

        /// <summary>
        /// Ritorna il prog id del dispatcher.
        /// </summary>
        /// <returns>Prog id del dispatcher</returns>
        private string GetComponentProgId()
        {
            return string.Format("valvivex.{0}.Connector.MdRDispatcher", _projectName);
        }

        /// <summary>
        /// Invia una request al processo Host
        /// </summary>
        /// <param name="action">Azione da inviare al processo Host</param>
        public void SendAction(string action)
        {
            Sender.SendAction(action);
        }

        /// <summary>
        /// Invia una request al processo Host
        /// </summary>
        /// <param name="action">Azione da inviare al processo Host</param>
        /// <param name="body">Contenuto da serializzare e passare al processo Host</param>
        public void SendAction(string action, object body)
        {
            Sender.SendAction(action, body);
        }

        /// <summary>
        /// Invia una request al processo Host
        /// </summary>
        /// <param name="action">Azione da inviare al processo Host</param>
        public void SendAction(string action, XmlReader reader)
        {
            Sender.SendAction(action, reader);
        }

        /// <summary>
        /// Invia una request al processo Host
        /// </summary>
        /// <param name="action">Azione da inviare al processo Host</param>
        /// <param name="response">Contenuto della risposta.</param>
        public void SendActionAndWaitResponse<TResponse>(string action, ref TResponse response)
        {
            // Ref parameters cannot be captured by a lambda, so action and result travel through
            // State. The send runs on a pool thread while the caller blocks until the event is
            // set.
            var state = new State<string, TResponse>() { Input = action };
            Exception error = null;
            ThreadPool.QueueUserWorkItem(new WaitCallback(s =>
            {
                var state2 = (State<string, TResponse>)s;
                try
                {
                    // The sender starts from default(TResponse); the value the caller passed in
                    // response is never forwarded.
                    TResponse output = state2.Output;
                    Sender.SendActionAndWaitResponse<TResponse>(state2.Input, ref output);
                    state2.Output = output;
                }
                catch (Exception ex)
                {
                    error = ex;
                }
                finally
                {
                    state2.EventWaitHandle.Set();
                }
            }), state);
            state.EventWaitHandle.WaitOne();
            if (error != null)
            {
                throw error;
            }
            response = state.Output;
        }

        /// <summary>
        /// Invia una request al processo Host e attende la risposta
        /// </summary>
        /// <param name="action">Azione da inviare al processo Host</param>
        /// <param name="body">Contenuto da serializzare e passare al processo Host</param>
        /// <param name="response">Contenuto della risposta.</param>
        public void SendActionAndWaitResponse<TResponse>(string action, object body, ref TResponse response)
        {
            var state = new State<object, TResponse>() { Input = body };
            Exception error = null;
            ThreadPool.QueueUserWorkItem(new WaitCallback(s =>
            {
                var state2 = (State<object, TResponse>)s;
                try
                {
                    TResponse output = state2.Output;
                    Sender.SendActionAndWaitResponse<TResponse>(action, state2.Input, ref output);
                    state2.Output = output;
                }
                catch (Exception ex)
                {
                    error = ex;
                }
                finally
                {
                    state2.EventWaitHandle.Set();
                }
            }), state);
            state.EventWaitHandle.WaitOne();
            if (error != null)
            {
                throw error;
            }
            response = state.Output;
        }

        /// <summary>
        /// Invia una request al processo Host e attende la risposta
        /// </summary>
        /// <param name="action">Azione da inviare al processo Host</param>
        /// <param name="reader">Contenuto da passare al processo Host</param>
        /// <param name="response">Contenuto della risposta.</param>
        public void SendActionAndWaitResponse(string action, XmlReader reader, ref string response)
        {
            var state = new State<XmlReader, string>() { Input = reader };
            Exception error = null;
            ThreadPool.QueueUserWorkItem(new WaitCallback(s =>
            {
                var state2 = (State<XmlReader, string>)s;
                try
                {
                    string output = state2.Output;
                    Sender.SendActionAndWaitResponse(action, state2.Input, ref output);
                    state2.Output = output;
                }
                catch (Exception ex)
                {
                    error = ex;
                }
                finally
                {
                    state2.EventWaitHandle.Set();
                }
            }), state);
            state.EventWaitHandle.WaitOne();
            if (error != null)
            {
                throw error;
            }
            response = state.Output;
        }

        /// <summary>
        /// Imposta la path base per la comunicazione WCF.
        /// </summary>
        /// <param name="appCode">Codice utente per la gestione della comunicazione tra processi.</param>
        /// <param name="projectName">Nome del progetto per il quale ricavare la pipe di comunicazione.</param>
        private void SetServiceEndpointInternal(string appCode, string projectName)
        {
            var endpoint = string.Format(
                "{0}://{1}/{2}/{3}/{4}",
                "net.pipe", 
                "localhost", 
                projectName,
                Environment.UserName,
                appCode);
            if (_isMdr)
            {
                endpoint += "MdR";
            }
            endpoint = HttpUtility.UrlPathEncode(endpoint);
            _serviceEndpoint = endpoint;
        }

        /// <summary>
        /// Imposta l'endpoint di comunicazione.
        /// </summary>
        /// <param name="appCode">Codice utente dell'applicazione.</param>
        private void SetServiceEndpoint(string appCode)
        {
            // An endpoint given to the constructor always wins. One is derived only when none was
            // given and an app code exists.
            if (String.IsNullOrEmpty(_serviceEndpoint) && !String.IsNullOrEmpty(appCode))
            {
                //Se l'endpoint è assente, viene calcolato a partire dal codice dell'utenza e il nome del progetto.
                SetServiceEndpointInternal(appCode, _projectName);
            }
        }

        /// <summary>
        /// Metodo non più utilizzato, l'endpoint viene calcolato internamente a partire dal nome utente di Windows e dall'utenza del prodotto da attivare. Per l'impostazione dell'endpoint di comunicazione vedi: <see cref="RemoteHostAgent.RemoteHostAgent(Uri)"/>
        /// </summary>
        /// <param name="appCode"></param>
        /// <param name="projectName"></param>
        [Obsolete("Questo metodo non deve essere più utilizzato. L'endpoint viene risolto internamente all'istanza.", true)]
        public static void SetServiceEndpoint(string appCode, string projectName)
        {
        }

        #region Internal Classes

        class State<TInput, TOutput>
        {
            public TInput Input { get; set; }

            public TOutput Output { get; set; }

            public EventWaitHandle EventWaitHandle = new ManualResetEvent(false);
        }

        #endregion
    }
}
