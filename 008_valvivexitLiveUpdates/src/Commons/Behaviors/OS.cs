namespace valvivex.it.LiveUpdates.Commons.Behaviors
{
    /// <summary>
    /// Operating system of the client sent with each check
    /// </summary>
    public class OS
    {
        public string Name { get; set; }

        public string Version { get; set; }
    }
}
