/*
 * Finds an installed application's folders by reading string values from its HKLM registry subkey,
 * which is chosen from the TipoApplicativo given to the constructor. Helper uses the archive paths
 * to find the .mdb files, PathRegistry to find the workgroup file, and PathApplicativo to find
 * InfoConnector.xml.
 */
using System.IO;
using Microsoft.Win32;

namespace ImpostaUtenza
{
    internal enum TipoApplicativo
    {
        PROFIM,
        INFANTIA
    }

    internal class ApplicativoStudio
    {
        private TipoApplicativo _tipoApplicativo;
        private string _nomeApplicativo = string.Empty;

        /// <summary>
        /// The type picks the registry subkey under SOFTWARE\Melredex that every path property reads
        /// from.
        /// </summary>
        internal ApplicativoStudio(TipoApplicativo tipoApplicativo)
        { 
            _tipoApplicativo = tipoApplicativo;
            switch (tipoApplicativo)
            {
                case TipoApplicativo.PROFIM:
                    _nomeApplicativo = "Profim2000";
                    break;
                case TipoApplicativo.INFANTIA:
                    _nomeApplicativo = "Infantia";
                    break;
                default:
                    break;
            }
        }

        internal TipoApplicativo Tipo
        {
            get { return _tipoApplicativo; }
        }

        /// <summary>
        /// Each read goes to the registry and nothing is cached, so a changed value is seen on the
        /// next access.
        /// </summary>
        internal string PathApplicativo 
        {
            get { return getInfoRegistryApplicativo("Path Applicativo"); }
        }

        internal string PathArchiviBase
        {
            get { return getInfoRegistryApplicativo("Path Archivi Base"); }
        }

        internal string PathArchiviTabelle
        {
            get { return getInfoRegistryApplicativo("Path Archivi Tabelle"); }
        }

        internal string PathArchiviClinici
        {
            get { return getInfoRegistryApplicativo("Path Archivi Clinici"); }
        }

        internal string PathArchiviPersonalizzazioni
        {
            get { return getInfoRegistryApplicativo("Path Archivi Personalizzazione"); }
        }

        internal string PathArchiviFarmaci
        {
            get { return getInfoRegistryApplicativo("Path Archivi Farmaci"); }
        }

        internal string PathRegistry
        {
            get { return getInfoRegistryApplicativo("Path registry"); }
        }
        internal string Versione
        {
            get { return getInfoRegistryApplicativo("Versione"); }
        }

        /// <summary>
        /// Opens the subkey on every call and returns the named value as text. When the key or the
        /// value is missing, the result is an empty string.
        /// </summary>
        internal string getInfoRegistryApplicativo(string tipoInfo)
        {
            string valore = string.Empty;
            RegistryKey reg = null;
            reg = Registry.LocalMachine.OpenSubKey("SOFTWARE\\Melredex\\" + _nomeApplicativo);
            if (reg != null)
            {
                valore = reg.GetValue(tipoInfo, string.Empty).ToString();
            }
            return valore;
        }
    }
}
