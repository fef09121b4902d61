/*
 * Fills the request's operating system from Environment.OSVersion: the platform enum name, such as
 * Win32NT, and the version as dotted text. It replaces any OS already set.
 */
using System;
using valvivex.it.LiveUpdates.Commons.Behaviors;
using valvivex.it.LiveUpdates.Model;

namespace valvivex.it.LiveUpdates.Helpers
{
    public static class OSHelper
    {
        /// <summary>
        /// Fill the operating system of the request
        /// </summary>
        public static void SetOSInformation(ICheck productFeatures)
        {
            productFeatures.OperatingSystem = new OS()
            {
                Name = Environment.OSVersion.Platform.ToString(),
                Version = Environment.OSVersion.Version.ToString()
            };
        }
    }
}
