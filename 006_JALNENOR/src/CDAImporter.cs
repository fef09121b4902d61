/*
 * Declares the single abstract operation for importing a parsed CDA report document.
 */
using valvivex.Integra.Model.Windows.Anagrafiche;

using valvivex.Integra.Model.Esiti;
using valvivex.CDA.Reader;
using valvivex.CDA.Reader.V2;
using System.Xml.Linq;

abstract class CDAImporter
{

	internal abstract void ImportaRefertoCDA(XDocument CDAdocument);

}
