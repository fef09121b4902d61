using System;

namespace valvivex.Integra.Triggers
{
    /// <summary>
    /// Marca un'azione di un controller come schedulata: SchedulerHost la invia ogni Seconds secondi.
    /// </summary>
    [AttributeUsage(AttributeTargets.Method)]
    public class TriggerAttribute : Attribute
    {
        public TriggerAttribute(int seconds)
        {
            this.Seconds = seconds;
        }

        public int Seconds { get; private set; }
    }
}
