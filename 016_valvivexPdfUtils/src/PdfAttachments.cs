/*
 * Embeds files into PDFs and reads them back with iTextSharp. Attach stamps a file specification
 * into an in-memory copy of the document. GetAttachments follows the catalog's /Names entry to the
 * /EmbeddedFiles name tree; ReadKids descends through intermediate nodes and ReadNames turns leaf
 * arrays into PdfAttachment objects.
 */
using valvivex.Pdf.Utils.Model;
using valvivex.iTextSharp.text.pdf;
using System;
using System.Collections.Generic;
using System.IO;

namespace valvivex.Pdf.Utils
{
    public class PdfAttachments : IPdfAttachments
	{
        public byte[] Attach(byte[] pdf, byte[] attachment, string displayAttachmentName)
		{
            using (MemoryStream m = new MemoryStream())
            {
                try
                {
                    var reader = new PdfReader(pdf);
                    var stamper = new PdfStamper(reader, m);
                    var fileSpecification = PdfFileSpecification.FileEmbedded(stamper.Writer, displayAttachmentName, attachment);

                    stamper.AddFileAttachment(displayAttachmentName, fileSpecification);
                    reader.Close();
                    stamper.Close();

                    // Taken only after stamper.Close, which finishes writing the document into m.
                    return m.ToArray();
                }
                catch (Exception ex)
                {
                    EventLogger.Error(ex);
                    throw;
                }
            }
        }

        /// <summary>
        /// Empty when there is no /Names or /EmbeddedFiles, and on any failure, which is only
        /// logged. toReturn is replaced only after a read completes, so a failure midway loses all
        /// partial results.
        /// </summary>
        public List<PdfAttachment> GetAttachments(byte[] pdf)
		{
            var toReturn = new List<PdfAttachment>();
            try
            {
                var pdfReader = new PdfReader(pdf);
                PdfDictionary catalog = pdfReader.Catalog;

                PdfDictionary names = (PdfDictionary)PdfReader.GetPdfObject(catalog.Get(PdfName.NAMES));
                if (names != null)
                {
                    PdfDictionary embedded = (PdfDictionary)PdfReader.GetPdfObject(names.Get(PdfName.EMBEDDEDFILES));

                    if (embedded != null)
                    {
                        // A name tree node holds either /Kids or a flat /Names array, and the root
                        // is read as one or the other.
                        if (embedded.Contains(PdfName.KIDS))
                        {
                            var kidsSpecs = embedded.GetAsArray(PdfName.KIDS);
                            toReturn = ReadKids(kidsSpecs);
                        }
                        else
                        {
                            var fileSpecs = embedded.GetAsArray(PdfName.NAMES);
                            toReturn = ReadNames(fileSpecs);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                EventLogger.Error(ex);
            }

            return toReturn;
        }

        /// <summary>
        /// Recurses through /Kids and collects /Names leaves, flattening a tree of any depth into
        /// one list in tree order.
        /// </summary>
        private List<PdfAttachment> ReadKids(PdfArray kidsSpecs)
        {
            var toReturn = new List<PdfAttachment>();
            for (int i = 0; i < kidsSpecs.Size; i++)
            {
                var k2 = (PdfDictionary)kidsSpecs.GetAsDict(i);
                foreach (PdfName pdfNameKeys in k2.Keys)
                {
                    if (pdfNameKeys.Equals(PdfName.NAMES))
                    {
                        var arr = k2.GetAsArray(PdfName.NAMES);
                        toReturn.AddRange(ReadNames(arr));
                    }
                    if (pdfNameKeys.Equals(PdfName.KIDS))
                    {
                        var arr = k2.GetAsArray(PdfName.KIDS);
                        toReturn.AddRange(ReadKids(arr));
                    }
                }
            }

            return toReturn;
        }

        /// <summary>
        /// The array alternates key and file specification, so for six elements the loop reads
        /// specifications at indexes 1, 3 and 5; a null array yields an empty list.
        /// </summary>
        private List<PdfAttachment> ReadNames(PdfArray fileSpecs)
        {
            var toReturn = new List<PdfAttachment>();

            if (fileSpecs != null)
            {
                for (int i = 0; i < fileSpecs.Size; i += 2)
                {
                    PdfDictionary dic = fileSpecs.GetAsDict(i + 1);
                    PdfDictionary refs = dic.GetAsDict(PdfName.EF);
                    foreach (PdfName key in refs.Keys)
                    {
                        // One attachment is added for each /EF key that the specification also
                        // holds as a file name, so a specification with both /F and /UF yields two
                        // entries with identical bytes.
                        if (refs.Contains(key) && dic.Contains(key))
                        {
                            var fs = (PRStream)PdfReader.GetPdfObject(refs.GetAsIndirectObject(key));
                            var fileName = dic.GetAsString(key).ToString();
                            var attachmentBytes = PdfReader.GetStreamBytes(fs);

                            toReturn.Add(new PdfAttachment(fileName, attachmentBytes));
                        }
                    }
                }
            }

            return toReturn;
        }
    }
}
