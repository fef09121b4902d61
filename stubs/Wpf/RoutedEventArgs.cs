// Stand-in for WPF's System.Windows.RoutedEventArgs (PresentationCore), which Mono does not ship.
// Only what the host names: the event-args type its tray handler takes.
namespace System.Windows
{
    public class RoutedEventArgs : EventArgs
    {
    }
}
