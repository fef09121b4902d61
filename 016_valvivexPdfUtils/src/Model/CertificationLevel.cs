/*
 * Sign casts these values directly to int, so their numbers must stay as they are.
 */
namespace valvivex.Pdf.Utils.Model
{
    public enum CertificationLevel
    {
        NotCertified = 0,
        CertifiedNoChangesAllowed = 1,
        CertifiedFormFilling = 2,
        CertifiedFormFillingAndAnnotation = 3
    }
}
