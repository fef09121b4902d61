using System;

namespace valvivex.CDA.Reader
{
    /// <summary>
    /// Elemento chiave valore indicizzabile tramite Chiave
    /// </summary>
    public class CDAItem
    {
        private String _key;
        private String _value;

        /// <summary>
        /// Key and value are normalised on construction, so an empty string is stored as null and
        /// surrounding spaces are dropped.
        /// </summary>
        public CDAItem(String key, String value)
        {
            _key = TrimString(key);
            _value = TrimString(value);
        }

        /// <summary>
        /// Restituisce o imposta la chiave in forma pulita (senza spazi) 
        /// </summary>
        public String Key
        {
            get { return _key; }
            set { _key = TrimString(value); }
        }

        /// <summary>
        /// Restituisce o imposta il Valore del campo in forma pulita (senza spazi)
        /// </summary>
        public String Value
        {
            get { return _value; }
            set { _value = TrimString(value); }
        }

        /// <summary>
        /// Funzione di supporto per la normalizzazione dell'oggetto campo
        /// </summary>
        public static String TrimString(String value)
        {
            if (String.IsNullOrEmpty(value))
            {
                return null;
            }
            else
            {
                return value.Trim();
            }
        }
    }
}
