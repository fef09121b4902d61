/*
 * Renders HTML to PDF through an IProcessor, falling back to WkHtmlToPdfProcessor when given null.
 * String input is encoded as UTF-8 and then takes the byte path.
 */
using System;
using System.Text;
using valvivex.Pdf.Utils.Processors;

namespace valvivex.Pdf.Utils
{
    public class PdfGenerator : IPdfGenerator
    {
        private readonly IProcessor processor;

        public PdfGenerator(IProcessor processor)
        {
            if (processor == null)
            {
                processor = new WkHtmlToPdfProcessor();
            }
            this.processor = processor;
        }

        public byte[] CreateFromHtml(string htmlContent)
        {
            var source = Encoding.UTF8.GetBytes(htmlContent);
            return this.CreateFromHtml(source);
        }

        public byte[] CreateFromHtml(byte[] source)
        {
            try
            {
                // Initialize, Execute, Clear and then Result, in the order the fluent interfaces
                // allow. An exception from any step is logged and rethrown, and in that case Clear
                // is skipped.
                return this.processor
                    .Initialize()
                    .Execute(source)
                    .Clear()
                    .Result;
            }
            catch (Exception ex)
            {
                EventLogger.Error(ex);
                throw;
            }
        }
    }
}
