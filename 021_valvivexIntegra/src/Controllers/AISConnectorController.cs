using System.Collections.Specialized;

namespace valvivex.Integra.Controllers
{
    /// <summary>
    /// Azioni "AISConnector/...", inviate dal dispatcher MdR del connettore.
    /// </summary>
    public class AISConnectorController : Controller
    {
        /// <summary>
        /// Imposta nel contesto la sessione e il canale che il connettore assegna all'avvio.
        /// </summary>
        public void SetContext(StringDictionary context)
        {
            IntegraContext.Current.SessionId = context["SessionId"];
            IntegraContext.Current.Channel = context["Channel"];
        }
    }
}
