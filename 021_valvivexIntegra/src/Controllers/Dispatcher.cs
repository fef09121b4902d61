/*
 * Keeps the host services set by the host and an action table that is built on the first
 * SendAction. Each call looks up the method and builds at most one argument. It then creates a new
 * controller instance and invokes the method on it, returning the method's result.
 */
using System;
using System.Collections.Generic;
using System.Reflection;
using System.Runtime.Serialization;
using System.ServiceModel.Channels;
using valvivex.Integra.Bootstrapper;

namespace valvivex.Integra.Controllers
{
    /// <summary>
    /// Esegue le azioni ("Nome/Metodo") sui controller. Il corpo arriva come oggetto dall'host o
    /// come Message dal gateway: in quel caso è letto con il DataContractSerializer del tipo del
    /// parametro, lo stesso con cui il connettore lo scrive.
    /// </summary>
    public static class Dispatcher
    {
        private static IHostServices _hostServices;
        private static Dictionary<string, MethodInfo> _actions;

        public static IHostServices HostServices
        {
            get { return _hostServices; }
        }

        public static void SetHostServices(IHostServices hostServices)
        {
            _hostServices = hostServices;
        }

        public static object SendAction(string action, object body)
        {
            if (_actions == null)
            {
                _actions = ControllerBootstrapper.FindActions();
            }

            MethodInfo method;
            if (action == null || !_actions.TryGetValue(action, out method))
            {
                throw new InvalidOperationException("Nessun handler per l'azione " + action);
            }

            var parameters = method.GetParameters();
            var arguments = new object[parameters.Length];
            // Only methods with exactly one parameter receive the body. With two or more
            // parameters every argument stays null.
            if (parameters.Length == 1)
            {
                var message = body as Message;
                if (message != null && parameters[0].ParameterType != typeof(Message))
                {
                    // An empty Message becomes a null argument. When the parameter is itself of
                    // type Message, the message is passed on unchanged.
                    body = message.IsEmpty ? null : new DataContractSerializer(parameters[0].ParameterType).ReadObject(message.GetReaderAtBodyContents());
                }
                arguments[0] = body;
            }

            try
            {
                // Activator needs a public parameterless constructor. A new controller is created
                // for each call, so instance fields keep nothing between actions.
                return method.Invoke(Activator.CreateInstance(method.DeclaringType), arguments);
            }
            catch (TargetInvocationException ex)
            {
                // Callers such as the gateway get the controller's own exception and message
                // instead of the reflection wrapper.
                throw ex.InnerException;
            }
        }
    }
}
