/*
 * Tests the PDF service end to end: attaching files and reading them back, signing with PKCS#7 or
 * CAdES and reading the signature's state and signer fields, and converting HTML through an
 * external wkhtmltopdf program found on disk. Input documents come from MakePdf, a one-paragraph
 * iText PDF. Signing certificates come from MakeCertificate, which builds self-signed RSA
 * certificates with BouncyCastle and packs each with its key into a PKCS#12 blob. Most results are
 * read back with iText's own reader rather than with the service under test. The converter tests
 * point the working folder and XDG_CONFIG_HOME at a fresh temp folder, and only then build their
 * own service.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using Org.BouncyCastle.Asn1.X509;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Crypto.Generators;
using Org.BouncyCastle.Crypto.Operators;
using Org.BouncyCastle.Math;
using Org.BouncyCastle.Pkcs;
using Org.BouncyCastle.Security;
using Org.BouncyCastle.X509;
using valvivex.Pdf.Utils;
using valvivex.Pdf.Utils.Exceptions;
using valvivex.Pdf.Utils.Model;
using Xunit;
using iText = iTextSharp.text;
using iTextPdf = iTextSharp.text.pdf;

// The processor tests change the working folder and %APPDATA% (XDG_CONFIG_HOME), which are process-wide.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

public class PdfTests
{
    /// <summary>
    /// Built on first use and then shared by every test in the run, so one RSA key generation
    /// serves all the signing tests. It is valid from a day ago to a year ahead, so it is in date
    /// whenever the tests run.
    /// </summary>
    static readonly Lazy<X509Certificate2> ValidCert = new Lazy<X509Certificate2>(() => MakeCertificate(DateTime.UtcNow.AddDays(-1), DateTime.UtcNow.AddYears(1)));
    /// <summary>
    /// Its whole validity window lies in the past, from two years ago to one year ago, so reading a
    /// signature made with it must report it as expired.
    /// </summary>
    static readonly Lazy<X509Certificate2> ExpiredCert = new Lazy<X509Certificate2>(() => MakeCertificate(DateTime.UtcNow.AddYears(-2), DateTime.UtcNow.AddYears(-1)));

    /// <summary>
    /// xUnit creates a new class instance for each test, so each test gets a fresh service.
    /// </summary>
    readonly PdfService service = new PdfService();

    // PDF-1
    [Fact]
    public void Attach_EmbedsTheFileUnderItsDisplayName()
    {
        // The name passed to Attach becomes the key in the catalog's EmbeddedFiles name tree.
        byte[] pdf = service.Attach(MakePdf(), Encoding.UTF8.GetBytes("<referto/>"), "referto.xml");

        // The flat Names array of the EmbeddedFiles tree alternates keys and file specification
        // dictionaries: index 0 is the first key and index 1 is its specification.
        var spec = new iTextPdf.PdfReader(pdf).Catalog.GetAsDict(iTextPdf.PdfName.Names).GetAsDict(iTextPdf.PdfName.Embeddedfiles).GetAsArray(iTextPdf.PdfName.Names);
        Assert.Equal("referto.xml", spec.GetAsString(0).ToString());
        // The specification's F entry holds the file name shown to the reader, and it must match
        // the tree key.
        Assert.Equal("referto.xml", spec.GetAsDict(1).GetAsString(iTextPdf.PdfName.F).ToString());
    }

    // PDF-2
    [Fact]
    public void GetAttachments_ListsEachFileWithNameTypeAndContent()
    {
        // The calls are chained, the second attaching to the output of the first, so the first
        // file must survive the rewrite made by the second.
        byte[] pdf = service.Attach(service.Attach(MakePdf(), new byte[] { 1, 2, 3 }, "esito.pdf"), Encoding.UTF8.GetBytes("ciao"), "nota.txt");

        var list = service.GetAttachments(pdf);
        // The names are sorted before comparing, so the check does not depend on the order of the
        // tree.
        Assert.Equal(new[] { "esito.pdf", "nota.txt" }, list.Select(a => a.Name).OrderBy(n => n));
        // FileType is the extension without its dot, so nota.txt gives txt.
        Assert.Equal("txt", list.Single(a => a.Name == "nota.txt").FileType);
        Assert.Equal("ciao", Encoding.UTF8.GetString(list.Single(a => a.Name == "nota.txt").Content));
        // A PDF with no Names dictionary yields an empty list rather than failing.
        Assert.Empty(service.GetAttachments(MakePdf()));
    }

    // PDF-2: a name tree split into Kids (many files) is walked too
    [Fact]
    public void GetAttachments_ReadsANameTreeWithKids()
    {
        var output = new MemoryStream();
        // The document is built with iText directly so the test controls the tree's shape. Seventy
        // attachments make iText split the EmbeddedFiles tree into Kids nodes instead of one flat
        // Names array, and the check at 66 confirms this before the service reads it.
        var stamper = new iTextPdf.PdfStamper(new iTextPdf.PdfReader(MakePdf()), output);
        // Each file is named fN.txt and holds the single byte N, so the service's result can be
        // checked by name: f69.txt must hold byte 69.
        for (int i = 0; i < 70; i++)
            stamper.AddFileAttachment("f" + i, iTextPdf.PdfFileSpecification.FileEmbedded(stamper.Writer, "f" + i + ".txt", "f" + i + ".txt", new byte[] { (byte)i }));
        stamper.Close();
        Assert.True(new iTextPdf.PdfReader(output.ToArray()).Catalog.GetAsDict(iTextPdf.PdfName.Names).GetAsDict(iTextPdf.PdfName.Embeddedfiles).Contains(iTextPdf.PdfName.Kids));

        var list = service.GetAttachments(output.ToArray());
        Assert.Equal(70, list.Count);
        Assert.Equal(new byte[] { 69 }, list.Single(a => a.Name == "f69.txt").Content);
    }

    // PDF-3: PKCS#7 or PAdES (CAdES) signature dictionary, signature covering the whole document
    [Theory]
    [InlineData(false, "adbe.pkcs7.detached", HashAlgorithm.SHA1)]
    [InlineData(true, "ETSI.CAdES.detached", HashAlgorithm.SHA256)]
    public void Sign_WritesADetachedSignatureOfTheChosenKind(bool pades, string subFilter, HashAlgorithm hash)
    {
        // NotCertified makes an approval signature rather than a certification one. The pades flag
        // chooses the SubFilter written to the signature dictionary, one of the two kinds given in
        // InlineData.
        byte[] signed = service.Sign(MakePdf(), ValidCert.Value, hash, CertificationLevel.NotCertified, pades);

        var fields = new iTextPdf.PdfReader(signed).AcroFields;
        string name = fields.GetSignatureNames().Single();
        // GetAsName returns a PdfName whose text keeps the leading slash, hence the prefix.
        Assert.Equal("/" + subFilter, fields.GetSignatureDictionary(name).GetAsName(iTextPdf.PdfName.Subfilter).ToString());
        // Covering the whole document means the signed byte range reaches the end of the file, so
        // nothing was appended after signing.
        Assert.True(fields.SignatureCoversWholeDocument(name));
        // Verify recomputes the digest over the signed ranges and checks it against the signer's
        // key, independently of the service's own reading.
        Assert.True(fields.VerifySignature(name).Verify());
    }

    // PDF-4
    [Fact]
    public void GetSignature_ReadsSignerFieldsAndVerifies()
    {
        // The document is signed after it already holds an attachment, with SHA-512, PAdES and no
        // changes allowed, so the test also shows that the attachment can still be read after
        // signing.
        byte[] signed = service.Sign(service.Attach(MakePdf(), new byte[] { 7 }, "a.bin"), ValidCert.Value, HashAlgorithm.SHA512, CertificationLevel.CertifiedNoChangesAllowed, true);

        // the signer's certificate is trusted as a root of this user, so its chain builds
        var roots = new X509Store(StoreName.Root, StoreLocation.CurrentUser);
        // ReadWrite is needed for Add and Remove. The removal sits in finally, so a failing read
        // does not leave the certificate trusted for later tests or for the user account.
        roots.Open(OpenFlags.ReadWrite);
        // A copy rebuilt from RawData carries only the public certificate, so no private key is
        // placed in the root store.
        roots.Add(new X509Certificate2(ValidCert.Value.RawData));
        valvivex.Pdf.Utils.Model.PdfSignature signature;
        try
        {
            signature = service.GetSignature(signed);
        }
        finally
        {
            roots.Remove(new X509Certificate2(ValidCert.Value.RawData));
            roots.Close();
        }
        Assert.Equal(SignatureState.Signed, signature.State);
        // Signer, Organization, Country and Unit come from the CN, O, C and OU parts of the
        // subject that MakeCertificate writes.
        Assert.Equal("ROSSI MARIO", signature.Signer);
        Assert.Equal("Laboratorio Analisi Esempio", signature.Organization);
        Assert.Equal("IT", signature.Country);
        Assert.Equal("Refertazione", signature.Unit);
        Assert.Equal("a.bin", service.GetAttachments(signed).Single().Name);
        // An unsigned PDF yields null rather than a signature with some state.
        Assert.Null(service.GetSignature(MakePdf()));
    }

    [Fact]
    public void GetSignature_IsNotValid_WhenTheCertificateExpiredOrTheDocumentWasAltered()
    {
        // Signing with the expired certificate still succeeds; only the reading side marks the
        // signature NotValid.
        byte[] expired = service.Sign(MakePdf(), ExpiredCert.Value, HashAlgorithm.SHA256, CertificationLevel.NotCertified, false);
        Assert.Equal(SignatureState.NotValid, service.GetSignature(expired).State);

        byte[] altered = service.Sign(MakePdf(), ValidCert.Value, HashAlgorithm.SHA256, CertificationLevel.NotCertified, false);
        altered[10] ^= 0x01; // a byte of the header's binary comment, inside the signed range
        Assert.Equal(SignatureState.NotValid, service.GetSignature(altered).State);

        // a certificate of its own making, in date but trusted by no root
        byte[] untrusted = service.Sign(MakePdf(), ValidCert.Value, HashAlgorithm.SHA256, CertificationLevel.NotCertified, false);
        // Unlike the previous test, this one adds no root, so the self-signed chain does not build
        // and the state is NotValid even though the document is intact.
        Assert.Equal(SignatureState.NotValid, service.GetSignature(untrusted).State);
    }

    [Fact]
    public void Sign_FailsWithSignatureFailure_WithoutDocumentCertificateOrKey()
    {
        // An empty byte array counts as no document. The service's Italian messages are compared
        // exactly, so changing their text breaks these checks.
        Assert.Equal("Documento da firmare non presente", Assert.Throws<SignatureFailureException>(() => service.Sign(new byte[0], ValidCert.Value, HashAlgorithm.SHA256, CertificationLevel.NotCertified, true)).Message);
        Assert.Equal("Certificato di firma non presente", Assert.Throws<SignatureFailureException>(() => service.Sign(MakePdf(), null, HashAlgorithm.SHA256, CertificationLevel.NotCertified, true)).Message);

        // Rebuilt from RawData, the certificate has no private key, so signing itself fails. The
        // service wraps that failure in its generic message and keeps the cause as InnerException.
        var publicOnly = new X509Certificate2(ValidCert.Value.RawData);
        var ex = Assert.Throws<SignatureFailureException>(() => service.Sign(MakePdf(), publicOnly, HashAlgorithm.SHA256, CertificationLevel.NotCertified, true));
        Assert.Equal("Non è stato possibile firmare il documento.", ex.Message);
        Assert.NotNull(ex.InnerException);
    }

    // PDF-5: wkhtmltopdf found under %ProgramFiles(x86)%\VALVIVEX (empty on Mono: the working folder), copied to %APPDATA%
    [Fact]
    public void CreateFromHtml_ConvertsThroughWkhtmltopdf()
    {
        string root = NewProcessorFolders();
        string install = Path.Combine(root, "VALVIVEX", "wkhtmltopdf");
        Directory.CreateDirectory(install);
        // The converter comes from the stubs folder of the test output and is copied into the
        // install location that the service searches.
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "stubs", "wkhtmltopdf.exe"), Path.Combine(install, "wkhtmltopdf.exe"));
        // Mono starts it as a native program, so it must carry the executable bit.
        Chmod(Path.Combine(install, "wkhtmltopdf.exe"));

        byte[] pdf = new PdfService().CreateFromHtml("<html><body><h1>Referto</h1></body></html>");

        // The converter's output must parse as a one-page PDF.
        Assert.Equal(1, new iTextPdf.PdfReader(pdf).NumberOfPages);
        // After a run, the converter has been copied under XDG_CONFIG_HOME, which Mono uses as the
        // application-data folder, into Component/wkhtmltopdf and a version-named folder.
        Assert.True(File.Exists(Path.Combine(root, "AppData", "VALVIVEX", "Component", "wkhtmltopdf", "0.12.4.0", "wkhtmltopdf.exe")));
    }

    // The processor takes exit codes 0 and 2 as success and reads the PDF; any other fails
    [Theory]
    [InlineData(2, true)]
    [InlineData(1, false)]
    public void CreateFromHtml_AcceptsExitCodesZeroAndTwoOnly(int exitCode, bool accepted)
    {
        string root = NewProcessorFolders();
        string copy = Path.Combine(root, "AppData", "VALVIVEX", "Component", "wkhtmltopdf", "0.12.4.0");
        Directory.CreateDirectory(copy);
        // The shell script is written straight to the place where the copied converter lives, so
        // the service finds it without any install folder. The script takes its last argument as
        // the output path, and printf's %% yields a single %, so the file holds %PDF-prova. It
        // then exits with the code under test.
        File.WriteAllText(Path.Combine(copy, "wkhtmltopdf.exe"), "#!/bin/sh\nfor a; do out=\"$a\"; done\nprintf '%%PDF-prova' > \"$out\"\nexit " + exitCode + "\n");
        Chmod(Path.Combine(copy, "wkhtmltopdf.exe"));

        // With exit code 2, the returned bytes must equal what the script wrote. With 1, a plain
        // Exception carrying the service's message is thrown.
        if (accepted)
            Assert.Equal("%PDF-prova", Encoding.ASCII.GetString(new PdfService().CreateFromHtml("<p/>")));
        else
            Assert.Equal("Non è stato possibile generare il pdf", Assert.Throws<Exception>(() => new PdfService().CreateFromHtml("<p/>")).Message);
    }

    [Fact]
    public void CreateFromHtml_FailsWhenNoWkhtmltopdfIsInstalled()
    {
        string root = NewProcessorFolders();
        // An empty install folder and no copy under AppData leave the converter unfound. The
        // not-found error arrives as the inner exception of the one thrown.
        Directory.CreateDirectory(Path.Combine(root, "VALVIVEX"));

        var ex = Assert.Throws<Exception>(() => new PdfService().CreateFromHtml("<p/>"));
        Assert.Equal("wkhtmltopdf.exe non trovato.", ex.InnerException.Message);
    }

    /// <summary>
    /// Creates a uniquely named temp folder and makes it both the working folder and the
    /// XDG_CONFIG_HOME root, with AppData below it, so each converter test starts from empty
    /// folders. The process-wide settings are not restored afterwards.
    /// </summary>
    static string NewProcessorFolders()
    {
        string root = Path.Combine(Path.GetTempPath(), "pdftests-" + Guid.NewGuid().ToString("N"));
        Directory.CreateDirectory(root);
        Environment.CurrentDirectory = root;
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(root, "AppData"));
        return root;
    }

    static void Chmod(string path)
    {
        // Waits for chmod to finish, so the file is executable before the service starts it.
        Process.Start("chmod", "+x \"" + path + "\"").WaitForExit();
    }

    static byte[] MakePdf()
    {
        var output = new MemoryStream();
        var document = new iText.Document();
        iTextPdf.PdfWriter.GetInstance(document, output);
        document.Open();
        document.Add(new iText.Paragraph("Referto di prova"));
        // Closing the document writes the finished PDF into the stream, which must happen before
        // ToArray.
        document.Close();
        return output.ToArray();
    }

    /// <summary>
    /// Generates a 1024-bit RSA pair and a certificate whose issuer equals its subject, then passes
    /// both through an in-memory PKCS#12 store, because that is how X509Certificate2 is given the
    /// private key along with the certificate.
    /// </summary>
    static X509Certificate2 MakeCertificate(DateTime notBefore, DateTime notAfter)
    {
        var random = new SecureRandom();
        var keys = new RsaKeyPairGenerator();
        keys.Init(new KeyGenerationParameters(random, 1024));
        AsymmetricCipherKeyPair pair = keys.GenerateKeyPair();

        var name = new X509Name("C=IT,O=Laboratorio Analisi Esempio,OU=Refertazione,SURNAME=ROSSI,GIVENNAME=MARIO,CN=ROSSI MARIO");
        var gen = new X509V3CertificateGenerator();
        // A random 64-bit probable prime serves as a positive serial number.
        gen.SetSerialNumber(BigInteger.ProbablePrime(64, random));
        gen.SetIssuerDN(name);
        gen.SetSubjectDN(name);
        gen.SetNotBefore(notBefore);
        gen.SetNotAfter(notAfter);
        gen.SetPublicKey(pair.Public);
        var cert = gen.Generate(new Asn1SignatureFactory("SHA256WITHRSA", pair.Private, random));

        var store = new Pkcs12StoreBuilder().Build();
        store.SetKeyEntry("firma", new AsymmetricKeyEntry(pair.Private), new[] { new X509CertificateEntry(cert) });
        using (var pfx = new MemoryStream())
        {
            // The password only protects the in-memory blob, and it must match the one passed to
            // X509Certificate2 on the next line.
            store.Save(pfx, "prova".ToCharArray(), random);
            return new X509Certificate2(pfx.ToArray(), "prova", X509KeyStorageFlags.Exportable);
        }
    }
}
