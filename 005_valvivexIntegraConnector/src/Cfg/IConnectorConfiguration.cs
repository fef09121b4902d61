namespace valvivex.Integra.Connector.Cfg
{
    /// <summary>
    /// Configurazione del Connector (implementata da ConnectorContext).
    /// </summary>
    public interface IConnectorConfiguration
    {
    }
}
