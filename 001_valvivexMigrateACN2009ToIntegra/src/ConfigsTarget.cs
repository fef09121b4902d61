namespace valvivex.Migrate.ACN2009ToIntegra
{
    /// <summary>
    /// Applicazione e progetto di destinazione della migrazione: gli stessi valori che l'host
    /// tiene in IntegraContext (TipoApplicazione "V", "I" o "P").
    /// </summary>
    internal static class ConfigsTarget
    {
        internal static string TipoApplicazione;
        internal static string ProjectIdentifier;
    }
}
