/*
 * Checks repeatedly, on a background thread, whether a given process owns a named section handle,
 * while the caller waits at most the timeout. Each check scans the handles from HandleUtil, raises
 * EndSearch when one matches, and then ends the loop.
 */
using valvivex.Integra.Connector.Utility;
using System;
using System.Linq;
using System.Threading;

namespace valvivex.Integra.Connector
{
    internal class DiscoveryHandle
    {
        public event EndSearchEventHandler EndSearch;

        /// <summary>
        /// This blocks the caller for at most timeout milliseconds (default 30000), then returns
        /// whether or not the section was found. The search thread stops polling once the caller returns.
        /// </summary>
        public void AsyncSearch(int processId, HandleType type, string name, int timeout = 30000)
        {
            // Set by the thread when its loop ends, so the caller wakes early on success.
            var signal = new AutoResetEvent(false);
            var stop = new ManualResetEvent(false);

            var t = new Thread(() => 
            {
                var found = false;
                // WaitOne(0) checks the stop flag without blocking.
                while (!found && !stop.WaitOne(0))
                {
                    found = Worker(processId, type, name);
                    if (found)
                    {
                        if (EndSearch != null)
                        {
                            EndSearch(found);
                        }
                    }
                }

                signal.Set();
            });
            
            t.Start();

            signal.WaitOne(timeout);
            // Stops the polling at its next check after the wait ends.
            stop.Set();
        }

        private bool Worker(int processId, HandleType type, string name)
        {
            var found = false;

            try
            {
                found = HandleUtil.GetHandles().FirstOrDefault(hi =>
                {
                    return hi.Type == HandleType.Section && hi.ProcessId == processId && hi.Name == name;
                }) != null;
            }
            catch (Exception ex)
            {
                Logger.Current.Error(ex.Message, ex);
                found = false;
            }

            // Every poll sleeps one second, even after an error, so a 30000 ms timeout allows
            // about 30 polls.
            Thread.Sleep(1000);
            return found;
        }

        public delegate void EndSearchEventHandler(bool found);
    }
}
