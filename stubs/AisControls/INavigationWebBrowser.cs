// Stand-in for the maker's control library (valvivex.AIS.Windows.Controls): a dialog's web browser, only held by the view models.
namespace valvivex.AIS.Windows.Controls.Behaviors
{
    public interface INavigationWebBrowser
    {
    }
}
