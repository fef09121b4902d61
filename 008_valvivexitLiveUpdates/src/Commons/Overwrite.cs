namespace valvivex.it.LiveUpdates.Commons
{
    /// <summary>
    /// How a downloaded settings file is treated when it already exists
    /// </summary>
    public enum Overwrite
    {
        always,
        once
    }
}
