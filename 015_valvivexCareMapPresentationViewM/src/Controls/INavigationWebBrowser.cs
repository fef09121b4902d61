// Stand-in for the maker's control library (valvivex.AIS.Windows.Controls): what a dialog's web browser navigates
// through; the view models only hold it (the WPF view that uses it is not in the repo).
namespace valvivex.AIS.Windows.Controls.Behaviors
{
    public interface INavigationWebBrowser
    {
    }
}
