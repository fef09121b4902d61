namespace valvivex.Integra.Messages.Markers
{
    /// <summary>
    /// Marca i messaggi che il MessageBroker consegna ai sottoscrittori.
    /// </summary>
    public interface IBrokerMessage
    {
    }
}
