// Example for 015 CareMap view model: builds the health-platform dialog model as its view would, prints the waiting
// message it shows, then hands it a navigation source and prints the change notifications a binding would get.
using System;
using valvivex.AIS.Windows.Controls.Behaviors;
using valvivex.CareMap.Presentation.ViewModels;

static class Program
{
    sealed class Browser : INavigationWebBrowser
    {
        public override string ToString() { return "browser della piattaforma"; }
    }

    static int Main()
    {
        var vm = new HealthPlatformViewModel();
        Console.WriteLine("Messaggio: \"{0}\" (attesa: {1}, visibile: {2})", vm.Message.Text, vm.Message.IsWaiting, vm.Message.IsVisible);

        vm.PropertyChanged += (s, e) => Console.WriteLine("Modificato: {0}", e.PropertyName);
        vm.NavigationSource = new Browser();
        Console.WriteLine("NavigationSource: {0}", vm.NavigationSource);
        return 0;
    }
}
