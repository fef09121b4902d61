namespace valvivex.Pdf.Utils.Model
{
    /// <summary>
    /// Hash Algorithms
    /// </summary>
    public enum HashAlgorithm
    {
        SHA1,

        SHA256,

        SHA384,

        SHA512
    }
}
