/*
 * Checks that the health platform view model starts with a visible waiting message and raises
 * PropertyChanged for NavigationSource only when the value changes.
 */
using System.Collections.Generic;
using valvivex.AIS.Windows.Controls.Behaviors;
using valvivex.CareMap.Presentation.ViewModels;
using Xunit;

public class CareMapTests
{
    sealed class Browser : INavigationWebBrowser { }

    // VM-1
    [Fact]
    public void HealthPlatformViewModel_ShowsTheWaitingMessageAndExposesItsNavigationSource()
    {
        var vm = new HealthPlatformViewModel();
        Assert.Equal("Autenticazione in corso", vm.Message.Text);
        Assert.True(vm.Message.IsWaiting);
        Assert.True(vm.Message.IsVisible);

        var changed = new List<string>();
        vm.PropertyChanged += (s, e) => changed.Add(e.PropertyName);
        var browser = new Browser();
        vm.NavigationSource = browser;
        // The same browser assigned again must raise no second notification.
        vm.NavigationSource = browser;

        Assert.Same(browser, vm.NavigationSource);
        Assert.Equal(new[] { "NavigationSource" }, changed);
    }
}
