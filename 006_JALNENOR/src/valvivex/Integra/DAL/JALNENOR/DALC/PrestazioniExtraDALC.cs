/*
 * Declares PrestazioniExtraDALC, a DALCBase subclass with no members of its own.
 */
using valvivex.Integra.Model.CustomTypes;
using valvivex.Integra.Model.Catalog;
using valvivex.Integra.Model.Entita;
using valvivex.Integra.Model.Soggetti;

namespace valvivex.Integra.DAL.JALNENOR.DALC
{
    public class PrestazioniExtraDALC : DALCBase
    {
    }
}
