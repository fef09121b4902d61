using System;

namespace valvivex.CDA.Reader
{
    /// <summary>
    /// Classe di supporto per la gestione degli errori
    /// </summary>
    internal static class ExceptionHelper
    {
        /// <summary>
        /// Lancia eccezione tipizzata per la gestione errori del CDAReader
        /// </summary>
        public static void ThrowApplicationException(params String[] args)
        {
            String message = String.Empty;
            foreach (String arg in args)
            {
                message += " " + arg;
            }

            throw new CDAException(message.Trim());
        }
    }
}
