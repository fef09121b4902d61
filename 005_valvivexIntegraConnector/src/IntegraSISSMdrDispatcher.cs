using System.IO;
using System.Reflection;
using System.Runtime.InteropServices;
using valvivex.Integra.Connector.Context;

namespace valvivex.Integra.Connector
{
    /// <summary>
    /// Dispatcher MdR del progetto IntegraSISS, creato sul client dal componente del canale virtuale.
    /// Il contesto viene impostato come fa il proxy, perché l'agente lo legge alla costruzione.
    /// </summary>
    [ComVisible(true)]
    [ProgId("valvivex.IntegraSISS.Connector.MdRDispatcher")]
    [ClassInterface(ClassInterfaceType.None)]
    public class IntegraSISSMdrDispatcher : BaseMdrDispatcher
    {
        public IntegraSISSMdrDispatcher()
        {
            var context = ConnectorContext.Current;
            context.ProjectIdentifier = IntegraSISSCOMProxy.Project;
            context.ProjectName = IntegraSISSCOMProxy.Project;
            context.HostName = IntegraSISSCOMProxy.Host;
            context.HostPath = Path.GetDirectoryName(Assembly.GetAssembly(typeof(BaseMdrDispatcher)).Location);
        }
    }
}
