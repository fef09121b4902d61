using System;
using System.Diagnostics;

namespace valvivex.Integra.DAL
{
    /// <summary>
    /// Logger of the data access layer: writes the errors to the trace listeners.
    /// </summary>
    public class DalIntegraLogger
    {
        private static readonly DalIntegraLogger _current = new DalIntegraLogger();

        public static DalIntegraLogger Current
        {
            get { return _current; }
        }

        public void Error(string message, Exception ex)
        {
            Trace.TraceError("{0}{1}{2}", message, Environment.NewLine, ex);
        }
    }
}
