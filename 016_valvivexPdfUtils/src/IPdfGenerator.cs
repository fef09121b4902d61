/*
 * Contract for rendering HTML, given as bytes or as a string, into PDF bytes.
 */
namespace valvivex.Pdf.Utils
{
	public interface IPdfGenerator
	{
		byte[] CreateFromHtml(byte[] source);

        byte[] CreateFromHtml(string htmlContent);
	}
}
