namespace valvivex.IntegraSISS.Commons
{
    /// <summary>
    /// Impostazioni del progetto IntegraSISS: gli stessi nomi che il connettore usa per l'endpoint
    /// (Project = "IntegraSISS") e il titolo della finestra dell'host.
    /// </summary>
    public static class ProjectSettings
    {
        public const string ProjectName = "IntegraSISS";

        public const string ProjectDisplayName = "Integrazione SISS";

        public const string ProjectIdentifier = "IntegraSISS";
    }
}
