using valvivex.Integra.Model.Codifiche;

namespace valvivex.Integra.Model.AttiClinici.PatientSummary
{
    /// <summary>
    /// Stato del paziente nel patient summary.
    /// </summary>
    public class StatoPaziente
    {
        public CapacitaMotoria CapacitaMotoria { get; set; }
    }
}
