// Namespaces that the files import but that hold none of the types they use.
namespace valvivex.Integra.Model.Windows.Anagrafiche { }
namespace valvivex.Integra.Model.Windows.EsamiLaboratorio { }
namespace valvivex.Integra.Model.Esiti { }
namespace valvivex.Integra.Model.CustomTypes { }
namespace valvivex.Integra.Model.Entita { }
namespace valvivex.Integra.Model.Catalog { }
namespace valvivex.Integra.Model.AttiClinici.Prescrizione { }
namespace valvivex.Integra.Model.AttiClinici.Vaccinazioni { }
namespace valvivex.CDA.Reader.V1 { }
namespace valvivex.CDA.Reader.V2 { }
namespace valvivex.CDA.Data.V1 { }
