/*
 * Writes information, warning and error entries to the Windows event log under a fixed source,
 * through one lazily created shared instance. Any failure while writing is swallowed, so logging
 * never raises an exception to the caller.
 */
using System;
using System.Diagnostics;

namespace valvivex.Integra.Connector.Utility
{
    public class Logger
    {
        private readonly string eventLogSource = "Valvivex.Integra.Connector";

        #region [   Ctor   ]

        private Logger()
        {

        }

        #endregion

        /// <summary>
        /// Singleton Instance 
        /// </summary>
        static volatile Logger _current = null;
        static object syncRoot = new Object();

        /// <summary>
        /// Instance
        /// </summary>
        public static Logger Current
        {
            get
            {
                if (_current == null)
                {
                    lock (syncRoot)
                    {
                        // Checked again inside the lock so a thread that waited does not create a
                        // second instance; _current being volatile makes the published instance
                        // visible to other threads.
                        if (_current == null)
                            _current = new Logger();
                    }
                }

                return _current;
            }
        }

        #region [   Write Entry   ]

        public void Info(string message, int logId = 0)
        {
            this.WriteEntry(message, logId, EventLogEntryType.Information);
        }

        public void Warning(string message, int logId = 0)
        {
            this.WriteEntry(message, logId, EventLogEntryType.Warning);
        }

        public void Error(string message, Exception ex, int logId = 0)
        {
            // The exception's ToString adds its type, message and stack trace, so the message
            // appears twice, e.g. "Timeout - System.TimeoutException: Timeout ...".
            this.WriteEntry(string.Format("{0} - {1}", message, ex), logId, EventLogEntryType.Error);
        }

        public void Error(Exception ex, int logId = 0)
        {
            this.Error(ex.Message, ex, logId);
        }

        private void WriteEntry(string message, int logId, EventLogEntryType logType)
        {
            try
            {

                using (EventLog eventLogger = new EventLog())
                {
                    eventLogger.Source = eventLogSource;
                    // An id of zero or less falls back to the overload that writes no event id.
                    if (logId > 0)
                    {
                        eventLogger.WriteEntry(message, logType, logId);
                    }
                    else
                    {
                        eventLogger.WriteEntry(message, logType);
                    }
                }

            }
            catch
            {

            }
        }

        #endregion
    }
}
