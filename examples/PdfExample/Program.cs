// Example for 016 Pdf.Utils: turns the HTML file named on the command line into a PDF (wkhtmltopdf through the
// processor), attaches the HTML file to it and lists the attachments back, signs it (PAdES, SHA-256) with a
// certificate made for the run, then reads and verifies the signature,
// with that certificate trusted as a root of this user. The files go to the output folder.
// The host's part: wkhtmltopdf.exe (stubs/wkhtmltopdf) is laid where an install puts it, under
// %ProgramFiles(x86)%\VALVIVEX, which Mono leaves empty, so the processor searches VALVIVEX in the working folder;
// %APPDATA% (Mono: XDG_CONFIG_HOME) points into the output folder, where the processor copies it.
using System;
using System.Diagnostics;
using System.IO;
using System.Security.Cryptography.X509Certificates;
using Org.BouncyCastle.Asn1.X509;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Crypto.Generators;
using Org.BouncyCastle.Crypto.Operators;
using Org.BouncyCastle.Math;
using Org.BouncyCastle.Pkcs;
using Org.BouncyCastle.Security;
using Org.BouncyCastle.X509;
using valvivex.Pdf.Utils;
using valvivex.Pdf.Utils.Model;

static class Program
{
    static int Main(string[] args)
    {
        if (args.Length != 2) { Console.Error.WriteLine("uso: PdfExample <file html> <cartella di uscita>"); return 2; }
        string html = Path.GetFullPath(args[0]);
        string outDir = Path.GetFullPath(args[1]);
        LayWkhtmltopdf(outDir);

        IPdfService service = new PdfService();

        byte[] pdf = service.CreateFromHtml(File.ReadAllBytes(html));
        Save(outDir, "referto.pdf", pdf);

        byte[] withAttachment = service.Attach(pdf, File.ReadAllBytes(html), Path.GetFileName(html));
        Save(outDir, "referto-allegato.pdf", withAttachment);
        foreach (var a in service.GetAttachments(withAttachment))
            Console.WriteLine("Allegato: {0} ({1}, {2} byte)", a.Name, a.FileType, a.Content.Length);

        X509Certificate2 cert = MakeCertificate(DateTime.UtcNow.AddDays(-1), DateTime.UtcNow.AddYears(1));
        Console.WriteLine("Certificato: {0}", cert.Subject);
        byte[] signed = service.Sign(withAttachment, cert, HashAlgorithm.SHA256, CertificationLevel.NotCertified, true);
        Save(outDir, "referto-firmato.pdf", signed);

        // Signed needs a chain to a trusted root: the run's certificate is trusted by this user while it is read.
        var roots = new X509Store(StoreName.Root, StoreLocation.CurrentUser);
        roots.Open(OpenFlags.ReadWrite);
        roots.Add(new X509Certificate2(cert.RawData));
        var signature = service.GetSignature(signed);
        roots.Remove(new X509Certificate2(cert.RawData));
        roots.Close();
        Console.WriteLine("Firma: {0}", signature);
        foreach (var a in service.GetAttachments(signed))
            Console.WriteLine("Allegato nel firmato: {0} ({1} byte)", a.Name, a.Content.Length);
        return signature != null && signature.State == SignatureState.Signed ? 0 : 1;
    }

    static void LayWkhtmltopdf(string outDir)
    {
        string programFiles = Path.Combine(outDir, "ProgramFilesX86");
        string target = Path.Combine(programFiles, "VALVIVEX", "wkhtmltopdf");
        Directory.CreateDirectory(target);
        string exe = Path.Combine(target, "wkhtmltopdf.exe");
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "stubs", "wkhtmltopdf.exe"), exe, true);
        Process.Start("chmod", "+x \"" + exe + "\"").WaitForExit();
        Environment.CurrentDirectory = programFiles;
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(outDir, "AppData"));
    }

    static void Save(string outDir, string name, byte[] bytes)
    {
        File.WriteAllBytes(Path.Combine(outDir, name), bytes);
        Console.WriteLine("Scritto {0} ({1} byte)", Path.Combine(outDir, name), bytes.Length);
    }

    // A self-signed RSA certificate with its private key, as a signer's certificate would come from the store.
    static X509Certificate2 MakeCertificate(DateTime notBefore, DateTime notAfter)
    {
        var random = new SecureRandom();
        var keys = new RsaKeyPairGenerator();
        keys.Init(new KeyGenerationParameters(random, 2048));
        AsymmetricCipherKeyPair pair = keys.GenerateKeyPair();

        var name = new X509Name("C=IT,O=Laboratorio Analisi Esempio,OU=Refertazione,SURNAME=ROSSI,GIVENNAME=MARIO,CN=ROSSI MARIO");
        var gen = new X509V3CertificateGenerator();
        gen.SetSerialNumber(BigInteger.ProbablePrime(64, random));
        gen.SetIssuerDN(name);
        gen.SetSubjectDN(name);
        gen.SetNotBefore(notBefore);
        gen.SetNotAfter(notAfter);
        gen.SetPublicKey(pair.Public);
        gen.AddExtension(X509Extensions.KeyUsage, true, new KeyUsage(KeyUsage.DigitalSignature | KeyUsage.NonRepudiation));
        Org.BouncyCastle.X509.X509Certificate bc = gen.Generate(new Asn1SignatureFactory("SHA256WITHRSA", pair.Private, random));

        var store = new Pkcs12StoreBuilder().Build();
        store.SetKeyEntry("firma", new AsymmetricKeyEntry(pair.Private), new[] { new X509CertificateEntry(bc) });
        using (var pfx = new MemoryStream())
        {
            store.Save(pfx, "esempio".ToCharArray(), random);
            return new X509Certificate2(pfx.ToArray(), "esempio", X509KeyStorageFlags.Exportable);
        }
    }
}
