using System;
using System.Collections.Generic;
using System.Linq;

namespace valvivex.CDA.Reader
{
    /// <summary>
    /// List of items kept unique by key through Add; items inserted through other List members such
    /// as Insert or AddRange are not deduplicated.
    /// </summary>
    public class CDAItems : List<CDAItem>
    {
        /// <summary>
        /// Aggiunge un campo alla lista. Se presente un campo con stessa chiave viene sostitutito
        /// </summary>
        /// <param name="item"></param>
        public new void Add(CDAItem item)
        {
            if (item == null) return;

            // Removing first keeps the newest value for a repeated key; for example, adding "code"
            // twice leaves only the second item, placed at the end.
            RemoveAll(i => i.Key == item.Key);

            base.Add(item);
        }

        /// <summary>
        /// Restituisce il campo con la chiave fornita
        /// </summary>
        public CDAItem GetByKey(String key)
        {
            // The lookup key is trimmed the same way stored keys are; an item stored with a null
            // key makes this comparison throw.
            return this.FirstOrDefault(i => i.Key.Equals(CDAItem.TrimString(key)));
        }

        /// <summary>
        /// Restituisce il campo con chiave key se esiste, altrimenti restituisci un campo con chiave key e valore defaultValue
        /// </summary>
        public CDAItem GetByKey(String key, String defaultValue)
        {
            var _tecnicalUnitMeasure = GetByKey(key);

            if (_tecnicalUnitMeasure != null) 
                return _tecnicalUnitMeasure;

            // The fallback item is built on the fly and not added to the list.
            return new CDAItem(key, defaultValue);
        }

        /// <summary>
        /// Indica se i campi non sono stati ancora impostati
        /// </summary>
        public Boolean IsEmpty()
        {
            return this.Count() == 0;
        }
    }
}
