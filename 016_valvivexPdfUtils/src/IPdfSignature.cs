/*
 * Contract for reading a PDF's signature details and for signing a PDF with a certificate, hash
 * algorithm, certification level and PAdES flag.
 */
using System.Security.Cryptography.X509Certificates;
using valvivex.Pdf.Utils.Model;
using PdfModule = valvivex.Pdf.Utils.Model;

namespace valvivex.Pdf.Utils
{
    public interface IPdfSignature
    {
		PdfModule.PdfSignature GetSignature(byte[] pdf);

		byte[] Sign(byte[] pdf, X509Certificate2 signerCert, HashAlgorithm hash, CertificationLevel certificationLevel, bool pades);
    }
}
