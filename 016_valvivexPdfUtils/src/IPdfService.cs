/*
 * Joins the attachment, signature and generation contracts so one object can serve all three.
 */
namespace valvivex.Pdf.Utils
{
    public interface IPdfService : IPdfAttachments, IPdfSignature, IPdfGenerator
    {
    }
}
