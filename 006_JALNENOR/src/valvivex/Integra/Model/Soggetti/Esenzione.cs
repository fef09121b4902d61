using System;

namespace valvivex.Integra.Model.Soggetti
{
    /// <summary>
    /// Esenzione di un paziente: codice dell'esenzione e, se c'è, codice del problema.
    /// </summary>
    public class Esenzione
    {
        public string CodiceEsenzione { get; set; }
        public string CodiceProblema { get; set; }
        public string Descrizione { get; set; }
        public DateTime? DataInizioValidita { get; set; }
        public DateTime? DataScadenza { get; set; }

        public string GetCodiceEsenzione()
        {
            return CodiceEsenzione;
        }

        public string GetCodiceProblema()
        {
            return CodiceProblema;
        }
    }
}
