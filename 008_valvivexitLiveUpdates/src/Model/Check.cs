/*
 * Request models for the update service. Check and CheckSettings implement ICheck with the same
 * device, client IP, product, version and OS fields, and OSHelper.SetOSInformation fills the OS.
 * RegisterUser carries a user's registration data, with a demo flag and extra name/value
 * parameters.
 */
using System.Collections.Generic;
using valvivex.it.LiveUpdates.Commons.Behaviors;

namespace valvivex.it.LiveUpdates.Model
{
    public class Check : ICheck
    {
        public string DeviceId { get; set; }

        public string ClientIp { get; set; }

        public string ProductCode { get; set; }

        public string ProductVersion { get; set; }

        public OS OperatingSystem { get; set; }
    }

    public class CheckSettings : ICheck
    {
        public string DeviceId { get; set; }

        public string ClientIp { get; set; }

        public string ProductCode { get; set; }

        public string ProductVersion { get; set; }

        public OS OperatingSystem { get; set; }
    }

    public class RegisterUser
    {
        public string ProductCode { get; set; }

        public bool IsDemo { get; set; }

        public string Surname { get; set; }

        public string Name { get; set; }

        public string Address { get; set; }

        public string City { get; set; }

        public string Phone { get; set; }

        public string Mail { get; set; }

        public string DeviceID { get; set; }

        /// <summary>
        /// Parameters is not created here, so it stays null until it is assigned.
        /// </summary>
        public Dictionary<string, string> Parameters { get; set; }
    }
}
