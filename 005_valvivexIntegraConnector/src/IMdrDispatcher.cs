using System.Runtime.InteropServices;

namespace valvivex.Integra.Connector
{
    /// <summary>
    /// Dispatcher MdR: riceve il messaggio SOAP codificato e restituisce la risposta codificata.
    /// </summary>
    [ComVisible(true)]
    public interface IMdrDispatcher
    {
        string ExecuteCommand(string request);
    }
}
