using valvivex.Integra.Messages.Markers;

namespace valvivex.Integra.Messages
{
    /// <summary>
    /// Notifica da mostrare all'utente come balloon dell'icona dell'host.
    /// </summary>
    public class NotifyMessage : IBrokerMessage
    {
        public string Text { get; private set; }

        public static NotifyMessage Show(string text)
        {
            return new NotifyMessage { Text = text };
        }
    }
}
