/*
 * Dialog view model whose constructor starts a waiting message on its own message model; it
 * exposes that model and a navigation browser source as keyed base-class values.
 */
using valvivex.AIS.Windows.Controls.Behaviors;
using valvivex.AIS.Windows.Controls.Common;
using valvivex.AIS.Windows.Controls.ViewModels;

namespace valvivex.CareMap.Presentation.ViewModels {
  public class HealthPlatformViewModel : DialogBaseViewModel {
    public HealthPlatformViewModel() {
      // Message must be set first, because the next line passes it to Messaging.Waiting.
      this.Message = new MessageViewModel();
      Messaging.Begin(Messaging.Waiting(Message, "Autenticazione in corso"));
    }

    public INavigationWebBrowser NavigationSource {
      get {
        // The getter and setter share this key, so both must change together.
        return this.GetValue<INavigationWebBrowser>("NavigationSource");
      }
      set {
        this.SetValue<INavigationWebBrowser>("NavigationSource", value);
      }
    }

    public MessageViewModel Message {
      get {
        return this.GetValue<MessageViewModel>("Message");
      }
      set {
        this.SetValue<MessageViewModel>("Message", value);
      }
    }
  }
}
