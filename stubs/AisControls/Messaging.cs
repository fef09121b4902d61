// Stand-in for the maker's control library (valvivex.AIS.Windows.Controls): prepares and shows dialog messages.
using valvivex.AIS.Windows.Controls.ViewModels;

namespace valvivex.AIS.Windows.Controls.Common
{
    public static class Messaging
    {
        /// <summary>Prepara sul messaggio un avviso di attesa con il testo dato.</summary>
        public static MessageViewModel Waiting(MessageViewModel message, string text)
        {
            message.Text = text;
            message.IsWaiting = true;
            return message;
        }

        /// <summary>Mostra il messaggio preparato.</summary>
        public static void Begin(MessageViewModel message)
        {
            message.IsVisible = true;
        }
    }
}
