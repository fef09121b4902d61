using valvivex.Integra.Connector.Context;
using System;
using System.Windows.Forms;
using System.IO;
using System.Reflection;

namespace valvivex.Integra.Connector
{
    /// <summary>
    /// Proxy base per oggetti COM
    /// </summary>
    public abstract class BaseCOMProxy: ICOMProxy
    {
        /// <summary>
        /// This is created by GetAgent on the first start, stop or send and then reused. An appCode
        /// passed on later calls does not change its endpoint.
        /// </summary>
        protected RemoteHostAgent _agent;

        /// <summary>
        /// Azione di errore da restituire in caso di errore
        /// </summary>
        /// <returns></returns>
        protected abstract string ErrorAction();

        /// <summary>
        /// Nome dell'applicazione Host
        /// </summary>
        protected abstract string HostName { get; }

        /// <summary>
        /// Identifcativo univoco del progetto
        /// </summary>
        protected abstract string ProjectIdentifier { get; }

        /// <summary>
        /// Nome del progetto
        /// </summary>
        protected abstract string ProjectName { get; }

        /// <summary>
        /// Avvio dell'host
        /// </summary>
        /// <param name="agent">Agente di comunicazione</param>
        /// <returns></returns>
        protected abstract bool StartAgent(RemoteHostAgent agent);

        /// <summary>
        /// Controlla se l'instanza può inviare messaggi
        /// </summary>
        /// <returns></returns>
        private bool CanSend()
        {
            // The string-payload SendAction and SendActionAndWaitResponse drop the call silently
            // until StartHost or StopHost has created the agent.
            return _agent != null;
        }

        /// <summary>
        /// Controlla se l'azione da inviare va saltata o meno
        /// </summary>
        /// <param name="action">Azione da inviare</param>
        /// <returns></returns>
        protected virtual bool SkipAction(string action)
        {
            // "App/RecuperaStato" is never sent by the waiting overloads. They return without
            // calling the agent and leave the response as it was. The fire-and-forget SendAction
            // overloads do not consult this check.
            if (action == "App/RecuperaStato")
                return true;

            return false;
        }

        /// <summary>
        /// Invia un'azione all'applicazione Host
        /// </summary>
        /// <param name="action">Azione da inviare</param>
        /// <param name="xmlSerialization">Serializzazione xml</param>
        public virtual void SendAction(string action, string xmlSerialization)
        {
            if (CanSend())
            {
                try
                {
                    // A null or empty payload sends the action with no body instead of parsing an
                    // empty document.
                    if (!String.IsNullOrEmpty(xmlSerialization))
                    {
                        var reader = System.Xml.XmlReader.Create(new StringReader(xmlSerialization));
                        _agent.SendAction(action, reader);
                    }
                    else
                    {
                        _agent.SendAction(action);
                    }
                }
                catch (Exception ex)
                {
                    // The failure is logged, then reported to the host as ErrorAction() with the
                    // exception as body. If that send also throws, the exception reaches the
                    // caller.
                    Utility.Logger.Current.Error(ex.Message.ToString(), ex);
                    _agent.SendAction(ErrorAction(), ex);
                }
            }
        }

        /// <summary>
        /// Invia un'azione all'applicazione Host attendendo la risposta
        /// </summary>
        /// <param name="action">Azione da inviare</param>
        /// <param name="xmlSerialization">Serializzazione xml</param>
        /// <returns>Risposta all'azione</returns>
        public virtual string SendActionAndWaitResponse(string action, string xmlSerialization)
        {
            var response = string.Empty;
            if (CanSend() && !SkipAction(action))
            {
                try
                {
                    if (!String.IsNullOrEmpty(xmlSerialization))
                    {
                        var reader = System.Xml.XmlReader.Create(new StringReader(xmlSerialization));
                        _agent.SendActionAndWaitResponse(action, reader, ref response);
                    }
                    else
                    {
                        // The explicit type argument is needed: with a bare null body the call
                        // would match both the XmlReader and the object overloads. It selects the
                        // generic object-body overload.
                        _agent.SendActionAndWaitResponse<string>(action, null, ref response);
                    }
                }
                catch (Exception ex)
                {
                    Utility.Logger.Current.Error(ex.Message.ToString(), ex);
                    _agent.SendAction(ErrorAction(), ex);
                }
            }
            // This is an empty string when there is no agent yet, the action is skipped, or the
            // send failed.
            return response;
        }

        /// <summary>
        /// With a null or empty appCode this returns false without creating an agent. Otherwise the
        /// result is whatever the subclass's StartAgent returns.
        /// </summary>
        public virtual bool StartHost(string appCode)
        {
            if (!string.IsNullOrEmpty(appCode))
            {
                var agent = GetAgent(appCode);
                return StartAgent(agent);
            }
            else
            {
                return false;
            }
        }

        /// <summary>
        /// A null or empty appCode does nothing. Otherwise Stop runs on the shared agent, creating
        /// it first if needed.
        /// </summary>
        public virtual void StopHost(string appCode)
        {
            if (!string.IsNullOrEmpty(appCode))
            {
                var agent = GetAgent(appCode);
                agent.Stop();
            }
        }

        /// <summary>
        /// ConnectorContext.Current is filled before the agent is built because the RemoteHostAgent
        /// constructor copies project, host, path and app code from it. This happens only on the
        /// first call. The app code is upper-cased, so "abc" becomes "ABC".
        /// </summary>
        private RemoteHostAgent GetAgent(string appCode)
        {
            if (_agent == null)
            {
                var hiddenForm = new Form();
                var context = ConnectorContext.Current;
                context.AppCode = appCode?.ToUpper();
                context.ProjectIdentifier = ProjectIdentifier;
                context.ProjectName = ProjectName;
                context.HostName = HostName;

                // The host executable is looked for in the folder that contains this connector
                // assembly.
                context.HostPath = Path.GetDirectoryName(Assembly.GetAssembly(typeof(BaseCOMProxy)).Location);
                _agent = new RemoteHostAgent();
            }
            return _agent;
        }

        /// <summary>
        /// Invia un'azione all'applicazione Host
        /// </summary>
        /// <param name="action">Azione da inviare</param>
        /// <param name="body">Oggetto da serializzare come contenuto del messaggio</param>
        public virtual void SendAction(string action, object body)
        {
            // If no agent exists yet, it is built with a null app code. No endpoint can then be
            // derived, so its constructor throws. An earlier StartHost or StopHost avoids this.
            var agent = GetAgent(null);
            agent.SendAction(action, body);
        }

        /// <summary>
        /// Invia un'azione all'applicazione Host attendendo la risposta
        /// </summary>
        /// <param name="action">Azione da inviare</param>
        /// <param name="body">Oggetto da serializzare come contenuto del messaggio</param>
        /// <param name="response">Risposta all'azione</param>
        public virtual void SendActionAndWaitResponse<TResponse>(string action, object body, ref TResponse response)
        {
            // Unlike the string-payload overloads, these do not check CanSend. They create the
            // agent on demand.
            if (!SkipAction(action))
            {
                var agent = GetAgent(null);
                agent.SendActionAndWaitResponse<TResponse>(action, body, ref response);
            }
        }

        /// <summary>
        /// Invia un'azione all'applicazione Host attendendo la risposta
        /// </summary>
        /// <param name="action">Azione da inviare</param>
        /// <param name="response">Risposta all'azione</param>
        public virtual void SendActionAndWaitResponse<T>(string action, ref T response)
        {
            if (!SkipAction(action))
            {
                var agent = GetAgent(null);
                agent.SendActionAndWaitResponse<T>(action, ref response);
            }
        }

        /// <summary>
        /// Invia un'azione all'applicazione Host
        /// </summary>
        /// <param name="action">Azione da inviare</param>
        public virtual void SendAction(string action)
        {
            var agent = GetAgent(null);
            agent.SendAction(action);
        }


    }
}
