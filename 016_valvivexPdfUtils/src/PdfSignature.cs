/*
 * Reads and creates PDF signatures with iTextSharp and BouncyCastle. GetSignature verifies each
 * signature field and returns the details of the one with the latest signing date. Sign reserves a
 * fixed-size /Contents slot with PdfStamper and copies the bytes its byte ranges cover. SignDoc
 * then wraps those bytes in a CMS signed data object built with the chain from GetX509Chain, and
 * Sign writes that object into the slot. Signing failures are logged and rethrown as
 * SignatureFailureException carrying the original exception.
 */
using Asn1X509 = valvivex.Org.BouncyCastle.Asn1.X509;
using PdfModule = valvivex.Pdf.Utils.Model;
using valvivex.Org.BouncyCastle.X509;
using valvivex.Org.BouncyCastle.X509.Store;
using valvivex.Org.BouncyCastle.Cms;
using valvivex.Pdf.Utils.Exceptions;
using valvivex.Pdf.Utils.Model;
using valvivex.iTextSharp.text.pdf;
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Security.Cryptography.X509Certificates;

namespace valvivex.Pdf.Utils
{
    public class PdfSignature : IPdfSignature
	{
        public PdfSignature()
        {
        }

        /// <summary>
        /// Returns null when the document has no signatures, whether the name list is null or
        /// empty, since FirstOrDefault of nothing is null.
        /// </summary>
        public PdfModule.PdfSignature GetSignature(byte[] pdf)
		{
			var reader = new PdfReader(pdf);

			AcroFields af = reader.AcroFields;
			var names = af.GetSignatureNames();

			if (names == null)
				return null;

			var signatures = new List<PdfModule.PdfSignature>();
			foreach (object signatureName in names)
			{
				PdfPKCS7 pkcs7 = af.VerifySignature((string)signatureName);
				PdfPKCS7.X509Name subjectFields = PdfPKCS7.GetSubjectFields(pkcs7.SigningCertificate);
				string organization = pkcs7?.SigningCertificate?.SubjectDN?.GetValueList(Asn1X509.X509Name.O)?.OfType<string>()?.FirstOrDefault();

				// Signer falls back to SURNAME and GIVENNAME from the subject, giving a single
				// space if both are missing. Organization falls back to the DN's first O value and
				// then to "NA". State is Signed only when the CMS verifies, the certificate is
				// valid now, and .NET builds its chain with revocation checking off; anything else
				// is NotValid.
				signatures.Add(new PdfModule.PdfSignature
				{
					Name = (string)signatureName,
					Signer = pkcs7.SignName ?? string.Concat(subjectFields?.GetField("SURNAME"), " ", subjectFields?.GetField("GIVENNAME")),
					Organization = subjectFields?.GetField("O") ?? organization ?? "NA",
                    Country = subjectFields?.GetField("C"),
                    Unit = subjectFields?.GetField("OU"),
                    Date = pkcs7.SignDate,
					State = pkcs7.Verify() && pkcs7.SigningCertificate.IsValidNow
						&& new X509Chain { ChainPolicy = { RevocationMode = X509RevocationMode.NoCheck } }.Build(new X509Certificate2(pkcs7.SigningCertificate.GetEncoded()))
						? SignatureState.Signed : SignatureState.NotValid
				});
			}

			// OrderByDescending is stable, so among signatures with equal dates the first in name
			// order wins.
			return signatures.OrderByDescending(d => d.Date).FirstOrDefault();
		}

        public byte[] Sign(byte[] pdf, X509Certificate2 signerCert, HashAlgorithm hash, CertificationLevel certificationLevel, bool pades)
        {
            if (pdf == null || pdf.Length == 0)
                throw Throw.Create<SignatureFailureException>("Documento da firmare non presente");

            if (signerCert == null)
                throw Throw.Create<SignatureFailureException>("Certificato di firma non presente");

            try
            {
                using (MemoryStream mOut = new MemoryStream())
                {
                    PdfReader readerForSign = new PdfReader(pdf);
                    // '\0' keeps the document's PDF version, null keeps temporary output in
                    // memory, and true appends an incremental update so earlier revisions and
                    // signatures stay intact.
                    PdfStamper stp = PdfStamper.CreateSignature(readerForSign, mOut, '\0', null, true);
                    stp.Writer.PDFXConformance = PdfWriter.PDFA1B;
                    stp.Writer.CreateXmpMetadata();

                    var sap = stp.SignatureAppearance;
                    sap.SignDate = DateTime.Now;
                    string information = signerCert.GetNameInfo(X509NameType.SimpleName, false) + "\n" + sap.SignDate.ToString("yyyy.MM.dd HH:mm");
                    sap.Layer2Text = information;

                    sap.Render = PdfSignatureAppearance.SignatureRender.Description;
                    sap.Acro6Layers = false;

                    // Custom signature dictionary
                    PdfName filterTo;
                    // pades chooses ETSI.CAdES.detached as the sub-filter, otherwise
                    // adbe.pkcs7.detached; the filter is Adobe.PPKLite in both cases.
                    if (!pades)
                        filterTo = PdfName.ADBE_PKCS7_DETACHED;
                    else
                        filterTo = PdfName.ETSI_CADES_DETACHED;

                    PdfSignatureExt dic = new PdfSignatureExt(PdfName.ADOBE_PPKLITE, filterTo)
                    {
                        Date = new PdfDate(sap.SignDate)
                    };

                    // The enum values match iTextSharp's levels: 0 gives an approval signature,
                    // and 1 to 3 give a certification signature with the stated allowed changes.
                    sap.CertificationLevel = (int)certificationLevel;
                    sap.CryptoDictionary = dic;

                    // 16384 bytes are reserved for the CMS object. /Contents is written in hex,
                    // two characters per byte plus two angle brackets, so 16384 * 2 + 2 = 32770
                    // characters are excluded from the signed range.
                    int csize = 16384;
                    Hashtable tableT = new Hashtable();
                    tableT[PdfName.CONTENTS] = csize * 2 + 2;
                    sap.PreClose(tableT, readerForSign.NumberOfPages);

                    Stream s = sap.RangeStream;
                    MemoryStream ss = new MemoryStream();
                    byte[] buff = new byte[8192];
                    int read2;
                    while ((read2 = s.Read(buff, 0, 8192)) > 0)
                        ss.Write(buff, 0, read2);

                    byte[] pk = SignDoc(ss.ToArray(), signerCert, hash, pades);
                    // pk is copied into a zero-filled buffer of csize so the hex string fills the
                    // slot exactly. An object larger than csize makes Array.Copy throw, which
                    // surfaces as SignatureFailureException.
                    byte[] outc = new byte[csize];

                    var dic2 = new PdfDictionary();
                    Array.Copy(pk, 0, outc, 0, pk.Length);

                    dic2.Put(PdfName.CONTENTS, new PdfString(outc).SetHexWriting(true));

                    sap.Close(dic2);

                    return mOut.ToArray();
                }
            }
            catch (Exception ex)
            {
                EventLogger.Error(ex);
                throw Throw.Create<SignatureFailureException>("Non è stato possibile firmare il documento.", ex);
            }
        }

        /// <summary>
        /// Puts the chain's certificates into the CMS object, or only the signer's certificate when
        /// no chain object exists, whether or not Build succeeded. The pades flag and the PKCS#7
        /// data content type OID are passed on to Generate.
        /// </summary>
        private byte[] SignDoc(byte[] doc, X509Certificate2 signerCert, HashAlgorithm hash, bool pades)
        {
            X509CertificateParser certParser = new X509CertificateParser();

            var chain = GetX509Chain(signerCert);

            IList certList = new ArrayList();
            if (chain != null)
            {
                var chainEnumerator = chain.ChainElements.GetEnumerator();
                while (chainEnumerator.MoveNext())
                {
                    var chainElement = chainEnumerator.Current;
                    certList.Add(certParser.ReadCertificate(chainElement.Certificate.RawData));
                }
            }
            else
                certList.Add(certParser.ReadCertificate(signerCert.RawData));

            IX509Store x509Certs = X509StoreFactory.Create("Certificate/Collection", new X509CollectionStoreParameters(certList));

            CmsSignedDataGenerator generator = new CmsSignedDataGenerator();
            generator.AddCertificates(x509Certs);
            // The enum name resolves to a digest OID; for example, new Oid("SHA256").Value is
            // "2.16.840.1.101.3.4.2.1".
            generator.AddSigner(signerCert, certParser.ReadCertificate(signerCert.RawData), new System.Security.Cryptography.Oid(hash.ToString()).Value);

            CmsProcessableByteArray cmsDoc = new CmsProcessableByteArray(doc);
            CmsSignedData generate = generator.Generate(signerCert, pades, "1.2.840.113549.1.7.1", cmsDoc, false, new List<byte[]>());

            return generate.GetEncoded();

        }

        /// <summary>
        /// Revocation is not checked. Null comes back only when Build throws; a chain that fails to
        /// validate is still returned with whatever elements were found.
        /// </summary>
        private X509Chain GetX509Chain(X509Certificate2 signingCertificate)
        {
            try
            {
                var chain = new X509Chain
                {
                    ChainPolicy =
                    {
                        RevocationMode = X509RevocationMode.NoCheck
                    }
                };

                chain.Build(signingCertificate);

                return chain;
            }
            catch
            {
                return null;
            }
        }
    }
}
