/*
 * Single entry point for attachment, signature and HTML-to-PDF work. Each call is forwarded
 * unchanged to one component per area, so results and exceptions are those of the components.
 */
using valvivex.Pdf.Utils.Model;
using System.Collections.Generic;
using System.Security.Cryptography.X509Certificates;

namespace valvivex.Pdf.Utils
{
    public class PdfService : IPdfService, IPdfAttachments, IPdfSignature, IPdfGenerator
    {
        private readonly IPdfAttachments pdfAttachments;
        private readonly IPdfSignature pdfSignature;
        private readonly IPdfGenerator pdfGenerator;

        /// <summary>
        /// The wiring is fixed here: no constructor accepts other implementations, and the
        /// generator receives null so that it uses WkHtmlToPdfProcessor.
        /// </summary>
        public PdfService()
        {
            pdfAttachments = new PdfAttachments();
            // This is the signing class of this namespace. The returned data type is written as
            // Model.PdfSignature to keep the two apart.
            pdfSignature = new PdfSignature();
            pdfGenerator = new PdfGenerator(null);
        }

        public byte[] Attach(byte[] pdf, byte[] attachment, string displayAttachmentName)
		{
            return pdfAttachments.Attach(pdf, attachment, displayAttachmentName);
        }

        public List<PdfAttachment> GetAttachments(byte[] pdf)
		{
            return pdfAttachments.GetAttachments(pdf);
        }

        public byte[] Sign(
            byte[] pdf, X509Certificate2 signerCert, HashAlgorithm hash, CertificationLevel certificationLevel, bool pades)
        {
            return pdfSignature.Sign(pdf, signerCert, hash, certificationLevel, pades);
        }

        public Model.PdfSignature GetSignature(byte[] pdf)
		{
            return pdfSignature.GetSignature(pdf);
        }

        public byte[] CreateFromHtml(byte[] source)
		{
            return pdfGenerator.CreateFromHtml(source);
        }

        public byte[] CreateFromHtml(string htmlContent)
		{
            return pdfGenerator.CreateFromHtml(htmlContent);
        }
    }
}
