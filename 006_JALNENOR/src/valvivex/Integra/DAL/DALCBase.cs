namespace valvivex.Integra.DAL
{
    /// <summary>
    /// Base of the data access classes (DALC).
    /// </summary>
    public abstract class DALCBase
    {
    }
}
