/*
 * Declares FlussiInformativiDALC, a DALCBase subclass with no members of its own.
 */
using valvivex.Integra.Model.AttiClinici;
using valvivex.Integra.Model.AttiClinici.Prescrizione;
using valvivex.Integra.Model.AttiClinici.Vaccinazioni;
using valvivex.Integra.Model.CustomTypes;
using valvivex.Integra.Model.Entita;
using valvivex.Integra.Model.Soggetti;

namespace valvivex.Integra.DAL.JALNENOR.DALC 
{
    public class FlussiInformativiDALC : DALCBase
    {
    }
}
