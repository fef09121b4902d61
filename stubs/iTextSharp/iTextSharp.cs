// Stand-in for the maker's renamed iTextSharp build (valvivex.iTextSharp, not served): the members 016 calls that the
// public package (iTextSharp.LGPLv2.Core) lacks or spells otherwise, written on top of the package under the namespace
// 016's files import.
using System.Collections;
using System.util;
using ITextPdf = global::iTextSharp.text.pdf;

namespace valvivex.iTextSharp.text.pdf
{
    /// <summary>Dizionario di firma personalizzato (/Type /Sig con /Filter e /SubFilter).</summary>
    public class PdfSignatureExt : ITextPdf.PdfSignature
    {
        public PdfSignatureExt(ITextPdf.PdfName filter, ITextPdf.PdfName subFilter)
            : base(filter, subFilter)
        {
        }
    }

    public static class PdfPackageExtensions
    {
        extension(ITextPdf.PdfName)
        {
            public static ITextPdf.PdfName ADBE_PKCS7_DETACHED => ITextPdf.PdfName.AdbePkcs7Detached;
            public static ITextPdf.PdfName ETSI_CADES_DETACHED => ITextPdf.PdfName.EtsiCadesDetached;
            public static ITextPdf.PdfName ADOBE_PPKLITE => ITextPdf.PdfName.AdobePpklite;
            public static ITextPdf.PdfName CONTENTS => ITextPdf.PdfName.Contents;
            public static ITextPdf.PdfName NAMES => ITextPdf.PdfName.Names;
            public static ITextPdf.PdfName EMBEDDEDFILES => ITextPdf.PdfName.Embeddedfiles;
            public static ITextPdf.PdfName KIDS => ITextPdf.PdfName.Kids;
        }

        extension(ITextPdf.PdfWriter writer)
        {
            public int PDFXConformance
            {
                get => writer.PdfxConformance;
                set => writer.PdfxConformance = value;
            }
        }

        extension(ITextPdf.PdfFileSpecification)
        {
            /// <summary>File incorporato dai soli byte, con il nome mostrato (il percorso serve solo senza byte).</summary>
            public static ITextPdf.PdfFileSpecification FileEmbedded(ITextPdf.PdfWriter writer, string fileDisplay, byte[] fileStore)
            {
                return ITextPdf.PdfFileSpecification.FileEmbedded(writer, fileDisplay, fileDisplay, fileStore);
            }
        }

        /// <summary>
        /// Chiude il documento lasciando gli spazi indicati (PdfName -> dimensione) e pone il campo firma (invisibile) sulla pagina data.
        /// </summary>
        public static void PreClose(this ITextPdf.PdfSignatureAppearance sap, Hashtable exclusionSizes, int page)
        {
            var sizes = new NullValueDictionary<ITextPdf.PdfName, int>();
            foreach (DictionaryEntry entry in exclusionSizes)
                sizes[(ITextPdf.PdfName)entry.Key] = (int)entry.Value;
            if (sap.IsInvisible())
                sap.SetVisibleSignature(new global::iTextSharp.text.Rectangle(0, 0, 0, 0), page, sap.FieldName);
            sap.PreClose(sizes);
        }
    }
}
