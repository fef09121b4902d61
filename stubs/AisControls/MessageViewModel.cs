// Stand-in for the maker's control library (valvivex.AIS.Windows.Controls): the message shown over a dialog.
namespace valvivex.AIS.Windows.Controls.ViewModels
{
    /// <summary>Messaggio mostrato sopra il dialogo (testo, attesa in corso, visibile).</summary>
    public class MessageViewModel : DialogBaseViewModel
    {
        public string Text
        {
            get { return GetValue<string>("Text"); }
            set { SetValue<string>("Text", value); }
        }

        public bool IsWaiting
        {
            get { return GetValue<bool>("IsWaiting"); }
            set { SetValue<bool>("IsWaiting", value); }
        }

        public bool IsVisible
        {
            get { return GetValue<bool>("IsVisible"); }
            set { SetValue<bool>("IsVisible", value); }
        }
    }
}
