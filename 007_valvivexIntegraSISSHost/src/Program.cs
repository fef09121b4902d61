/*
 * Runs a Windows Forms application around one Host window, built from the first command-line
 * argument after its placeholders are filled with the project name and the current user name.
 * Global handlers log fatal errors through IntegraLogger, and closing the host or exiting the
 * application ends the process with exit code 0.
 */
using System;
using System.Threading;
using System.Windows.Forms;
using valvivex.Integra.Common;
using valvivex.IntegraSISS.Commons;

namespace valvivex.IntegraSISS.Host
{
    static class Program
    {
        /// <summary>
        /// Punto de entrada principal de la aplicación.
        /// </summary>
        [STAThread]
        static void Main(string[] args)
        {
            // With no arguments, the process returns before any handler or window is set up.
            if (args.Length == 0)
            {
                return;
            }
            else
            {
                // args[0] is a composite format string: {0} becomes ProjectSettings.ProjectName
                // and {1} the user name. A malformed brace throws FormatException here, before the
                // handlers are registered.
                args[0] = string.Format(args[0], ProjectSettings.ProjectName, Environment.UserName);
            }

            // The handlers are attached before the form is created, so exceptions thrown while
            // Host is built are also logged.
            Application.ThreadException += ThreadException;
            AppDomain.CurrentDomain.UnhandledException += UnhandledException;
            Application.ApplicationExit += OnApplicationExit;
            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);
            
            Host host = new Host(args[0]);
            host.ClosedHost += OnClosedHost;
            
            Application.Run(host);
        }

        static void OnClosedHost(object sender, EventArgs e)
        {
            CloseAll();
        }

        static void OnApplicationExit(object sender, EventArgs e)
        {
            CloseAll();
        }

        static void CloseAll()
        {
            Application.Exit();
            // Environment.Exit follows Application.Exit so that the process ends even if other
            // foreground threads are still running.
            Environment.Exit(0);
        }

        /// <summary>
        /// Shutdown happens only when logging the original exception fails. If logging succeeds,
        /// the application keeps running.
        /// </summary>
        static void ThreadException(object sender, ThreadExceptionEventArgs e)
        {
            try
            {
                IntegraLogger.Current.Fatal(e.Exception.Message, e.Exception);
            }
            catch (Exception ex)
            {
                try
                {
                    IntegraLogger.Current.Fatal(ex.Message, ex);
                }
                finally
                {
                    CloseAll();
                }
            }
        }

        static void UnhandledException(object sender, UnhandledExceptionEventArgs args)
        {
            try
            {
                Exception e = (Exception)args.ExceptionObject;
                IntegraLogger.Current.Fatal(e.Message, e);

            }
            catch (OutOfMemoryException ex)
            {
                // If logging runs out of memory, the error is logged again and memory is flushed,
                // and unlike other failures the process is not shut down.
                IntegraLogger.Current.Fatal(ex.Message, ex);
                MemoryManagement.FlushMemory();
            }
            catch (Exception ex)
            {
                try
                {
                    IntegraLogger.Current.Fatal(ex.Message, ex);
                }
                finally
                {
                    CloseAll();
                }
            }
        }
    }
}
