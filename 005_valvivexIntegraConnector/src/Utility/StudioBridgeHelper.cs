/*
 * Maps string codes to two enums. Operation codes "0" to "6" map to the enum member with the same
 * number, while section codes map to members whose values differ from the codes. Any unmatched
 * code, including null, yields sconosciuta (1000).
 */
namespace valvivex.Integra.Connector.Utility
{
    public static class StudioBridgeHelper
    {
        public static TipoOperazioneStudio GetTipoOperazioneStudio(string TipoOperazione)
        {
            TipoOperazioneStudio operazione = TipoOperazioneStudio.sconosciuta;
            // A switch on a null string matches no case, so null also gives sconosciuta.
            switch (TipoOperazione)
            {
                case "0":
                    operazione = TipoOperazioneStudio.login;
                    break;
                case "1":
                    operazione = TipoOperazioneStudio.visualizzazione;
                    break;
                case "2":
                    operazione = TipoOperazioneStudio.modifica;
                    break;
                case "3":
                    operazione = TipoOperazioneStudio.inserimento;
                    break;
                case "4":
                    operazione = TipoOperazioneStudio.cancellazione;
                    break;
                case "5":
                    operazione = TipoOperazioneStudio.stampa;
                    break;
                case "6":
                    operazione = TipoOperazioneStudio.custom;
                    break;
            }
            return operazione;
        }

        public static TipoSezioneStudio GetTipoSezioneStudio(string SezioneStudio)
        {
            TipoSezioneStudio sezione = TipoSezioneStudio.sconosciuta;
            // Section codes are not enum values: "13" gives certificatiINPS, which is 0, so
            // casting the number would pick the wrong member, and a code such as "0" gives
            // sconosciuta.
            switch (SezioneStudio)
            {
                case "13":
                    sezione = TipoSezioneStudio.certificatiINPS;
                    break;
                case "14":
                    sezione = TipoSezioneStudio.certificatiINAIL;
                    break;
                case "40":
                    sezione = TipoSezioneStudio.vaccinazioni;
                    break;
                case "43":
                    sezione = TipoSezioneStudio.bilancidisalute;
                    break;
                case "11":
                    sezione = TipoSezioneStudio.prescrizione;
                    break;
            }
            return sezione;
        }

        public enum TipoOperazioneStudio
        {
            login = 0,
            visualizzazione = 1,
            modifica = 2,
            inserimento = 3,
            cancellazione = 4,
            stampa = 5,
            custom = 6,
            /// <summary>
            /// 1000 lies outside the range of mapped operations, so it cannot clash with a known
            /// code.
            /// </summary>
            sconosciuta = 1000,
        }

        /// <summary>
        /// Numbered 0 to 4 in declaration order, independent of the section codes mapped above.
        /// </summary>
        public enum TipoSezioneStudio
        {
            certificatiINPS = 0,
            certificatiINAIL = 1,
            vaccinazioni = 2,
            bilancidisalute = 3,
            prescrizione = 4,
            sconosciuta = 1000,
        }
    }
}
