namespace valvivex.Integra
{
    /// <summary>
    /// Contesto di processo della piattaforma: progetto, tipo applicazione e la sessione che il
    /// connettore imposta con AISConnector/SetContext.
    /// </summary>
    public class IntegraContext
    {
        private static readonly IntegraContext _current = new IntegraContext();

        private IntegraContext()
        {
        }

        public static IntegraContext Current
        {
            get { return _current; }
        }

        public string ProjectName { get; set; }

        public string ProjectDisplayName { get; set; }

        public string ProjectIdentifier { get; set; }

        public string TipoApplicazione { get; set; }

        public string SessionId { get; set; }

        public string Channel { get; set; }
    }
}
