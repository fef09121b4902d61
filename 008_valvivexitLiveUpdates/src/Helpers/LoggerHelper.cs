/*
 * Writes the full text of an exception, stack trace included, as a trace error.
 */
using System;
using System.Diagnostics;

namespace valvivex.it.LiveUpdates.Helpers
{
    public static class LoggerHelper
    {
        public static void Logger(Exception ex)
        {
            Trace.TraceError(ex.ToString());
        }
    }
}
