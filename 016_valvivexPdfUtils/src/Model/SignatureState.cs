/*
 * Signed has value 0, so default(SignatureState) is Signed, not NotSigned.
 */
namespace valvivex.Pdf.Utils.Model
{
    public enum SignatureState
    {
        Signed = 0,

        NotSigned = 1,

        NotValid = 2
    }
}
