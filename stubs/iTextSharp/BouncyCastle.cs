// Stand-in for the maker's renamed BouncyCastle build (valvivex.Org.BouncyCastle, not served): the members 016 calls
// that the public package (BouncyCastle.Cryptography 2.x, brought by iTextSharp.LGPLv2.Core) lacks, written on top of
// it under the namespaces 016's files import.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using Org.BouncyCastle.Asn1;
using Org.BouncyCastle.Asn1.Cms;
using Org.BouncyCastle.Asn1.Ess;
using Org.BouncyCastle.Asn1.Pkcs;
using Org.BouncyCastle.Asn1.X509;
using Org.BouncyCastle.Cms;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Security;
using Org.BouncyCastle.Utilities.Collections;
using BcX509 = global::Org.BouncyCastle.X509;
using AttributeTable = global::Org.BouncyCastle.Asn1.Cms.AttributeTable;

namespace valvivex.Org.BouncyCastle.Asn1.X509
{
    /// <summary>Nome X.509 (gli OID dei campi, p.es. O, sono quelli del pacchetto).</summary>
    public class X509Name : global::Org.BouncyCastle.Asn1.X509.X509Name
    {
        protected X509Name()
        {
        }
    }
}

namespace valvivex.Org.BouncyCastle.X509.Store
{
    /// <summary>Archivio di certificati da consegnare a CmsSignedDataGenerator.AddCertificates.</summary>
    public interface IX509Store : IStore<BcX509.X509Certificate>
    {
    }

    public class X509CollectionStoreParameters
    {
        private readonly ArrayList collection;

        public X509CollectionStoreParameters(ICollection collection)
        {
            this.collection = new ArrayList(collection);
        }

        internal ICollection GetCollection()
        {
            return collection;
        }
    }

    public static class X509StoreFactory
    {
        /// <summary>type è "Tipo/Archivio"; qui solo "Certificate/Collection".</summary>
        public static IX509Store Create(string type, X509CollectionStoreParameters parameters)
        {
            string[] parts = type.Split('/');
            // Only the Certificate/Collection pair is accepted, in any letter case. Any other type
            // throws ArgumentException here, including the CRL, attribute-certificate and
            // certificate-pair collection stores that BouncyCastle's own X509StoreFactory builds.
            // That factory throws NoSuchStoreException for a store kind it does not know.
            if (parts.Length != 2 || !parts[0].Equals("Certificate", StringComparison.OrdinalIgnoreCase)
                || !parts[1].Equals("Collection", StringComparison.OrdinalIgnoreCase))
                throw new ArgumentException("Tipo di archivio non supportato: " + type, nameof(type));
            return new X509CertificateCollectionStore(parameters.GetCollection().Cast<BcX509.X509Certificate>().ToList());
        }

        private sealed class X509CertificateCollectionStore : IX509Store
        {
            private readonly List<BcX509.X509Certificate> certificates;

            public X509CertificateCollectionStore(List<BcX509.X509Certificate> certificates)
            {
                this.certificates = certificates;
            }

            public IEnumerable<BcX509.X509Certificate> EnumerateMatches(ISelector<BcX509.X509Certificate> selector)
            {
                return certificates.Where(c => selector == null || selector.Match(c)).ToList();
            }
        }
    }
}

namespace valvivex.Org.BouncyCastle.Cms
{
    /// <summary>
    /// Firmatario da X509Certificate2: la chiave privata resta nel certificato (anche non esportabile, p.es. su smart
    /// card) e firma tramite .NET; il CMS è costruito dal pacchetto.
    /// </summary>
    public static class CmsSignedDataGeneratorExtensions
    {
        private sealed class PendingSigner
        {
            public X509Certificate2 Certificate;
            public BcX509.X509Certificate BcCertificate;
            public string DigestOid;
        }

        private static readonly ConditionalWeakTable<CmsSignedDataGenerator, PendingSigner> Signers =
            new ConditionalWeakTable<CmsSignedDataGenerator, PendingSigner>();

        public static void AddSigner(this CmsSignedDataGenerator generator, X509Certificate2 signerCert,
            BcX509.X509Certificate cert, string digestOid)
        {
            Signers.Remove(generator);
            Signers.Add(generator, new PendingSigner { Certificate = signerCert, BcCertificate = cert, DigestOid = digestOid });
        }

        /// <summary>
        /// Firma content con la chiave di signerCert. pades: attributi CAdES (signing-certificate-v2, senza
        /// signing-time); crls: CRL codificate da includere.
        /// </summary>
        public static CmsSignedData Generate(this CmsSignedDataGenerator generator, X509Certificate2 signerCert, bool pades,
            string signedContentType, CmsProcessable content, bool encapsulate, List<byte[]> crls)
        {
            PendingSigner signer;
            if (!Signers.TryGetValue(generator, out signer))
                throw new CmsException("Nessun firmatario aggiunto (AddSigner).");

            string digestName = DigestUtilities.GetAlgorithmName(new DerObjectIdentifier(signer.DigestOid)).Replace("-", "");
            var signatureFactory = new X509Certificate2SignatureFactory(signerCert, digestName);

            var builder = new SignerInfoGeneratorBuilder();
            if (pades)
                builder.WithSignedAttributeGenerator(new CadesSignedAttributeTableGenerator(signer.BcCertificate, signer.DigestOid));
            generator.AddSignerInfoGenerator(builder.Build(signatureFactory, signer.BcCertificate));

            if (crls != null)
            {
                var crlParser = new BcX509.X509CrlParser();
                foreach (byte[] crl in crls)
                    generator.AddCrl(crlParser.ReadCrl(crl));
            }

            Signers.Remove(generator);
            return generator.Generate(signedContentType, content, encapsulate);
        }

        private sealed class CadesSignedAttributeTableGenerator : CmsAttributeTableGenerator
        {
            private readonly AttributeTable signingCertificate;

            public CadesSignedAttributeTableGenerator(BcX509.X509Certificate cert, string digestOid)
            {
                byte[] certHash = DigestUtilities.CalculateDigest(digestOid, cert.GetEncoded());
                var essCert = new EssCertIDv2(new AlgorithmIdentifier(new DerObjectIdentifier(digestOid)), certHash);
                var attribute = new global::Org.BouncyCastle.Asn1.Cms.Attribute(
                    PkcsObjectIdentifiers.IdAASigningCertificateV2, new DerSet(new SigningCertificateV2(new[] { essCert })));
                signingCertificate = new AttributeTable(new Asn1EncodableVector(attribute));
            }

            public AttributeTable GetAttributes(IDictionary<CmsAttributeTableParameter, object> parameters)
            {
                return new DefaultSignedAttributeTableGenerator(signingCertificate)
                    .GetAttributes(parameters)
                    .Remove(CmsAttributes.SigningTime);
            }
        }

        private sealed class X509Certificate2SignatureFactory : ISignatureFactory
        {
            private readonly X509Certificate2 certificate;
            private readonly string digestName;

            public X509Certificate2SignatureFactory(X509Certificate2 certificate, string digestName)
            {
                this.certificate = certificate;
                this.digestName = digestName;
                AlgorithmDetails = new DefaultSignatureAlgorithmIdentifierFinder().Find(digestName + "withRSA");
            }

            public object AlgorithmDetails { get; }

            public IStreamCalculator<IBlockResult> CreateCalculator()
            {
                return new Calculator(certificate, digestName);
            }

            private sealed class Calculator : IStreamCalculator<IBlockResult>
            {
                private readonly X509Certificate2 certificate;
                private readonly string digestName;
                private readonly MemoryStream data = new MemoryStream();

                public Calculator(X509Certificate2 certificate, string digestName)
                {
                    this.certificate = certificate;
                    this.digestName = digestName;
                }

                public Stream Stream => data;

                public IBlockResult GetResult()
                {
                    RSA rsa = certificate.GetRSAPrivateKey();
                    if (rsa == null)
                        throw new CmsException("Il certificato di firma non ha una chiave privata RSA.");
                    byte[] signature = rsa.SignData(data.ToArray(), new HashAlgorithmName(digestName), RSASignaturePadding.Pkcs1);
                    return new SimpleBlockResult(signature);
                }
            }
        }
    }
}
