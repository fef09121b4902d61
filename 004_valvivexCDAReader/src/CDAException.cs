/*
 * Splits a leading bracketed code off an error text: "[ERRC0001] File non trovato" gives Code
 * "ERRC0001" and Message "File non trovato". FullMessage keeps the whole text.
 */
using System;

namespace valvivex.CDA.Reader
{
    /// <summary>
    /// Eccezione specifica della libreria
    /// </summary>
    public class CDAException : ApplicationException
    {
        String _code;
        String _message;
        String _fullMessage;

        public CDAException(String msg)
        {
            _fullMessage = msg;

            int iStart = msg.IndexOf("[ERR");
            // When either "[ERR" or "]" is missing, the whole text becomes Message and Code stays
            // null.
            int iEnd = msg.IndexOf("]");

            if (iStart >= 0 && iEnd >= 0)
            {
                _code = msg.Substring(iStart + 1, iEnd - iStart - 1);
                _message = msg.Substring(iEnd + 1).Trim();
            }
            else
            {
                _message = msg;
            }
        }

        public String Code { get { return _code; } }
        public override string Message { get { return _message; } }

        public String FullMessage { get { return _fullMessage; } }

    }
}
