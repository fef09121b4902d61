using valvivex.Integra.Messages;

namespace valvivex.Integra
{
    /// <summary>
    /// Servizi che l'host mette a disposizione del Dispatcher.
    /// </summary>
    public interface IHostServices
    {
        void BalloonMessage(NotifyMessage message);
    }
}
