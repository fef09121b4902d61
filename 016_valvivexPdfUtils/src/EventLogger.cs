/*
 * Writes entries to the Windows event log under one fixed source, as Error entries built from an
 * exception or as Information entries from a plain string. Each call opens and disposes its own
 * EventLog. If writing throws, for example when the source cannot be registered or used, the
 * exception's message goes to standard error instead of being rethrown.
 */
using System;
using System.Diagnostics;

namespace valvivex.Pdf.Utils
{
    public static class EventLogger
    {
		private static readonly string Source = "valvivex.Pdf.Utils";
        public static void Error(Exception ex)
        {
            try
            {
                using (var e = new EventLog()
                {
                    Source = EventLogger.Source
                })
                {
                    EventLog eventLog = e;
                    // Only the exception's Message reaches the log; its type, stack trace and
                    // inner exceptions are dropped.
                    string message = ex.Message;
                    EventLogEntryType error = EventLogEntryType.Error;
                    eventLog.WriteEntry(message, error);
                }
            }
            catch (Exception ex1)
            {
                Exception exception = ex1;
                Console.Error.WriteLine(exception.Message);
            }
        }

        public static void Info(string message)
        {
            try
            {
                using (var e = new EventLog()
                {
                    Source = EventLogger.Source
                })
                {
                    EventLog eventLog = e;
                    string str = message;
                    EventLogEntryType information = EventLogEntryType.Information;
                    eventLog.WriteEntry(str, information);
                }
            }
            catch (Exception ex)
            {
                Exception exception = ex;
                Console.Error.WriteLine(exception.Message);
            }
        }
    }
}
