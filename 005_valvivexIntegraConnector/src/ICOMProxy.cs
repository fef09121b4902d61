using System.Runtime.InteropServices;

namespace valvivex.Integra.Connector
{
    /// <summary>
    /// Interfaccia COM del proxy usata dal programma clinico.
    /// </summary>
    [ComVisible(true)]
    public interface ICOMProxy
    {
        bool StartHost(string appCode);

        void StopHost(string appCode);

        void SendAction(string action, string xmlSerialization);

        string SendActionAndWaitResponse(string action, string xmlSerialization);
    }
}
