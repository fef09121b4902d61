using System;
using System.Collections.Generic;
using System.Threading;
using valvivex.Integra.Bootstrapper;
using valvivex.Integra.Controllers;

namespace valvivex.Integra.Common.Scheduler
{
    /// <summary>
    /// Invia periodicamente le azioni dei controller marcate con [Trigger], solo quando canExecute
    /// lo consente.
    /// </summary>
    public class SchedulerHost
    {
        // Tiene vivi i timer: l'host crea lo scheduler senza conservarne il riferimento.
        private static readonly List<Timer> _timers = new List<Timer>();

        private readonly Func<bool> _canExecute;

        public SchedulerHost(Func<bool> canExecute)
        {
            _canExecute = canExecute;

            foreach (var trigger in ControllerBootstrapper.FindTriggers())
            {
                var action = trigger.Key;
                var period = TimeSpan.FromSeconds(trigger.Value);
                lock (_timers)
                {
                    _timers.Add(new Timer(state => this.Execute(action), null, period, period));
                }
            }
        }

        private void Execute(string action)
        {
            try
            {
                if (_canExecute())
                {
                    Dispatcher.SendAction(action, null);
                }
            }
            catch (Exception ex)
            {
                IntegraLogger.Current.Error(ex.Message, ex);
            }
        }
    }
}
