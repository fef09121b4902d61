/*
 * Binds the IntegraSISS project to the base COM proxy. The overrides give "IntegraSISS" as both
 * project identifier and name, "Host" as the host name and "App/Error" as the error action, and
 * they start the remote agent with a plain Start call.
 */
using System.Runtime.InteropServices;

namespace valvivex.Integra.Connector
{
    /// <summary>
    /// Proxy COM del progetto IntegraSISS, creato dal programma clinico.
    /// </summary>
    [ComVisible(true)]
    [ProgId("valvivex.IntegraSISS.Connector.COMProxy")]
    [ClassInterface(ClassInterfaceType.None)]
    public class IntegraSISSCOMProxy : BaseCOMProxy
    {
        /// <summary>
        /// These constants are also read by IntegraSISSMdrDispatcher, which puts the same values
        /// into ConnectorContext.
        /// </summary>
        internal const string Project = "IntegraSISS";
        internal const string Host = "Host";

        protected override string HostName
        {
            get { return Host; }
        }

        protected override string ProjectIdentifier
        {
            get { return Project; }
        }

        protected override string ProjectName
        {
            get { return Project; }
        }

        protected override string ErrorAction()
        {
            return "App/Error";
        }

        protected override bool StartAgent(RemoteHostAgent agent)
        {
            return agent.Start();
        }
    }
}
