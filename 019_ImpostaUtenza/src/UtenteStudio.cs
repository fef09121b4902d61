/*
 * Holds one UTENTI row, whether a connector integration is registered for that user, and the
 * application the row came from.
 */
using Microsoft.Win32;

namespace ImpostaUtenza
{
    internal class UtenteStudio
    {
        public int RecId { get; set; }
        public string Cognome { get;set;}
        public string Nome { get;set;}
        public string CodiceFiscale { get;set;}
        public string CodiceStudio { get;set;}
        public string NumeroRegionale { get; set; }
        public bool Integrato { get; set; }

        public ApplicativoStudio Applicativo { get; set; }

    }
}
