/*
 * Data classes holding string properties only: product license and version, and a license
 * activation tied to a device together with its check, where both of those share the same three
 * fields.
 */
namespace valvivex.it.LiveUpdates
{
    public class SetProductLicenseVersion
    {
        public string License { get; set; }

        public string ProductCode { get; set; }

        public string ProductVersion { get; set; }
    }

    public class ActivationLicense
    {
        public string DeviceId { get; set; }

        public string License { get; set; }

        public string ProductCode { get; set; }
    }

    public class CheckActivationLicense
    {
        public string DeviceId { get; set; }

        public string License { get; set; }

        public string ProductCode { get; set; }
    }
}
