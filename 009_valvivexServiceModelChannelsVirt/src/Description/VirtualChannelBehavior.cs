/*
 * Endpoint behavior that acts only on the client side, where it tunes the callback dispatcher that
 * handles messages coming back to the client; the validation, binding-parameter and service-side
 * hooks do nothing.
 */
using System.ServiceModel;
using System.ServiceModel.Channels;
using System.ServiceModel.Description;
using System.ServiceModel.Dispatcher;

namespace valvivex.ServiceModel.Channels.VirtualChannel.Description
{
    public class VirtualChannelBehavior : IEndpointBehavior
    {
        public void Validate(ServiceEndpoint endpoint)
        {
        }
        
        public void AddBindingParameters(ServiceEndpoint endpoint, BindingParameterCollection bindingParameters)
        {
        }

        public void ApplyDispatchBehavior(ServiceEndpoint endpoint, EndpointDispatcher endpointDispatcher)
        {
        }

        public void ApplyClientBehavior(ServiceEndpoint endpoint, ClientRuntime clientRuntime)
        {
            // Only bindings that implement IBindingRuntimePreferences change anything; with any
            // other binding the client runtime is left as it is.
            var runtimePreferences = endpoint.Binding as IBindingRuntimePreferences;
            if (runtimePreferences != null)
            {
                // The callback dispatcher receives synchronously when the binding asks for it, and
                // each callback endpoint then processes one message at a time.
                clientRuntime.CallbackDispatchRuntime.ChannelDispatcher.ReceiveSynchronously = runtimePreferences.ReceiveSynchronously;
                foreach (var ep in clientRuntime.CallbackDispatchRuntime.ChannelDispatcher.Endpoints)
                    ep.DispatchRuntime.ConcurrencyMode = ConcurrencyMode.Single;    
            }
        }
    }
}
