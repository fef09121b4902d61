using System;
using System.IO;
using valvivex.it.LiveUpdates.Model;

namespace valvivex.it.LiveUpdates.Helpers
{
    public static class FileHelper
    {
        /// <summary>
        /// Path where the settings file of the response is saved: product code and file name
        /// of the link, in the folder of the program
        /// </summary>
        public static string ComposeFilename(ICheck productFeatures, ICheckResponse response)
        {
            return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, productFeatures.ProductCode + "_" + Path.GetFileName(response.Link ?? string.Empty));
        }
    }
}
