/*
 * Immutable pair of code and description. Both values are set once in the constructor, and the
 * private setters keep outside code from changing them.
 */
namespace valvivex.Integra.Model.Codifiche
{
    /// <summary>
    /// Capacità motoria codificata: codice e descrizione.
    /// </summary>
    public class CapacitaMotoria
    {
        public CapacitaMotoria(string codice, string descrizione)
        {
            Codice = codice;
            Descrizione = descrizione;
        }

        public string Codice { get; private set; }
        public string Descrizione { get; private set; }
    }
}
