/*
 * Runs the per-user setup with no main window. Helper.ConfigurazioneUtenze yields the users, in
 * deactivation mode when "/disattivazione" is among the arguments. Each settings flag that is on
 * then applies its Helper step to every user in turn.
 */
using System;
using System.Windows.Forms;
using ImpostaUtenza.Properties;

namespace ImpostaUtenza
{
    static class Program
    {
        /// <summary>
        /// Apre la configurazione utenze ("/disattivazione" per la modalità di disattivazione) e
        /// applica a ogni utenza restituita le impostazioni abilitate nei settings.
        /// </summary>
        [STAThread]
        static void Main(string[] args)
        {
            Application.EnableVisualStyles();
            // Array.IndexOf compares whole strings, case-sensitively, so "/Disattivazione" or
            // "/disattivazione:x" leaves the flag false.
            bool disattivazione = Array.IndexOf(args, "/disattivazione") >= 0;
            foreach (UtenteStudio utente in Helper.ConfigurazioneUtenze(disattivazione))
            {
                if (Settings.Default.SetInfoConnector)
                    Helper.SetInfoConnector(utente, Settings.Default.StudioConnector, Settings.Default.DescrizioneIntegrazione);
                if (Settings.Default.SetMenu)
                    Helper.SetMenuComponenteEsterno(utente, Settings.Default.StudioConnector, Settings.Default.DescrizioneIntegrazione, Settings.Default.TipoIntegrazione);
                if (Settings.Default.SetBarcode)
                    Helper.SetBarcodeRicettario(utente);
                // Unlike the three steps above, the catalog is set only for users whose Integrato
                // is true.
                if (Settings.Default.SetCatalog && utente.Integrato)
                    Helper.SetCatalogoPrestazioni(utente, Settings.Default.CatalogoPrestazioni, Settings.Default.IntegraCatalogoPersonale);
            }
        }
    }
}
