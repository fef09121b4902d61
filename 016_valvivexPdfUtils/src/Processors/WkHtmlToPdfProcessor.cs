/*
 * Converts HTML to PDF by running wkhtmltopdf on temporary files. Initialize creates a random
 * directory under the temp path with matching .html and .pdf names. Execute writes the source,
 * runs the executable and reads the PDF into Result, and Clear deletes the directory. The
 * executable lives in a versioned folder under application data and is copied there on first use
 * from below Program Files (x86). Each step returns the same object, so its paths and Result serve
 * one run at a time.
 */
using System;
using System.Diagnostics;
using System.IO;

namespace valvivex.Pdf.Utils.Processors
{
	public class WkHtmlToPdfProcessor : IProcessor, IProcessorClear, IProcessorInstance
	{
        /// <summary>
        /// Includes VersionProcessor, so a new version installs into a fresh folder.
        /// </summary>
        private readonly string processorDirectory = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData),
            "VALVIVEX", "Component", "wkhtmltopdf", VersionProcessor);

        private const string ProcessorFileName = "wkhtmltopdf.exe";
        private const string VersionProcessor = "0.12.4.0";

        private string TempPath { get; set; }

        private string HtmlFilePath { get; set; }

        private string PdfFilePath { get; set; }

        public byte[] Result { get; set; }

        public IProcessorInstance Initialize()
        {
            Result = null;
            TempPath = Path.Combine(Path.GetTempPath(), Path.GetFileNameWithoutExtension(Path.GetRandomFileName()));
            Directory.CreateDirectory(TempPath);

            string tempName = Path.GetFileNameWithoutExtension(Path.GetRandomFileName());
            HtmlFilePath = Path.Combine(TempPath, $"{tempName}.html");
            PdfFilePath = Path.Combine(TempPath, $"{tempName}.pdf");

            return this;
        }

        public IProcessorClear Execute(byte[] source)
        {
            File.WriteAllBytes(HtmlFilePath, source);

            var process = UseWkhtmlProcess();
            // Exit codes 0 and 2 are accepted and the PDF is read; any other code throws, and a
            // missing PDF file makes ReadAllBytes throw.
            if (process == 0 || process == 2)
            {
                Result = File.ReadAllBytes(PdfFilePath);
                return this;
            }
            throw new Exception("Non è stato possibile generare il pdf");
        }

        public IProcessorClear Clear()
        {
            Delete();
            return this;
        }

        private void Delete()
        {
            try
            {
                // Errors are logged, not thrown, so Clear returns even when deletion fails.
                Directory.Delete(TempPath, true);
            }
            catch (Exception ex)
            {
                EventLogger.Error(ex);
            }
        }

        /// <summary>
        /// Takes the first match of a recursive search, in whatever order GetFiles returns, and
        /// overwrites any existing copy. A missing Program Files folder makes GetFiles throw.
        /// </summary>
        private void Install()
        {
            var path = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86), "VALVIVEX");
            string[] files = Directory.GetFiles(path.ToString(), ProcessorFileName, SearchOption.AllDirectories);
            if (files.Length == 0)
            {
                throw new Exception("Non è stato possibile generare il pdf.", new Exception("wkhtmltopdf.exe non trovato."));
            }
            Directory.CreateDirectory(processorDirectory);

            File.Copy(files[0], Path.Combine(processorDirectory, ProcessorFileName), true);
        }

        private string GetProcessor()
        {
            var path = Path.Combine(processorDirectory, ProcessorFileName);
            if (!File.Exists(path))
            {
                Install();
            }
            return path;
        }

        private int UseWkhtmlProcess()
        {
            var filePath = GetProcessor();

            // Sets 90 dpi, the print stylesheet, left, right, top and bottom margins of 2, 3, 1
            // and 0, and A4 paper.
            string arguments = "--dpi 90 --print-media-type -L 2 -R 3 -T 1 -B 0 -s A4";

            var process = new Process
            {
                StartInfo =
                {
                    FileName = filePath,
                    Arguments = $"{arguments} \"{HtmlFilePath}\" \"{PdfFilePath}\"",
                    UseShellExecute = true,
                    WorkingDirectory = TempPath,
                    WindowStyle = ProcessWindowStyle.Hidden
                }
            };
            process.Start();
            int result;
            try
            {
                // 180000 ms is three minutes. After a kill, the second wait lets ExitCode be read.
                if (!process.WaitForExit(180000))
                {
                    process.Kill();
                    process.WaitForExit();
                }

                result = process.ExitCode;
            }
            finally
            {
                process.Close();
            }

            return result;
        }
    }
}
