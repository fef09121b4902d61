/*
 * Process-wide logger reached through Current. Fatal and Error differ only in the level tag they
 * write, and every entry goes to standard error as a timestamped line.
 */
using System;

namespace valvivex.Integra.Common
{
    /// <summary>
    /// Logger di processo: una riga per voce, con livello ed eccezione, sullo standard error.
    /// </summary>
    public class IntegraLogger
    {
        private static readonly IntegraLogger _current = new IntegraLogger();

        public static IntegraLogger Current
        {
            get { return _current; }
        }

        public void Fatal(string message, Exception exception)
        {
            this.Write("FATAL", message, exception);
        }

        public void Error(string message, Exception exception)
        {
            this.Write("ERROR", message, exception);
        }

        private void Write(string level, string message, Exception exception)
        {
            // With a null exception the line ends after the message. Otherwise a newline and the
            // exception's ToString text follow, which can span several lines.
            Console.Error.WriteLine("{0:yyyy-MM-dd HH:mm:ss} {1} {2}{3}", DateTime.Now, level, message,
                exception == null ? string.Empty : Environment.NewLine + exception);
        }
    }
}
