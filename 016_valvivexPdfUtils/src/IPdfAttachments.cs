/*
 * Contract for embedding one file in a PDF and for listing the files embedded in one, with
 * documents passed as byte arrays.
 */
using System.Collections.Generic;
using valvivex.Pdf.Utils.Model;

namespace valvivex.Pdf.Utils
{
	public interface IPdfAttachments
	{
		byte[] Attach(byte[] pdf, byte[] attachment, string displayAttachmentName);

		List<PdfAttachment> GetAttachments(byte[] pdf);
	}
}
