/*
 * Response models of the service. CheckResponse and CheckSettingsResponse implement ICheckResponse
 * with status, message, link and behavior, and MessageForm and FileHelper read the message and
 * link. The settings response adds the Overwrite mode. The registration and license responses
 * carry only a status, and the two activation responses add a message.
 */
using valvivex.it.LiveUpdates.Commons;
using valvivex.it.LiveUpdates.Model;

namespace valvivex.it.LiveUpdates
{
    public class CheckResponse : ICheckResponse
    {
        public CheckStatus Status { get; set; }

        public string Message { get; set; }

        public string Link { get; set; }

        public string Behavior { get; set; }
    }

    public class CheckSettingsResponse : ICheckResponse
    {
        public CheckStatus Status { get; set; }

        public string Message { get; set; }

        public string Link { get; set; }

        public string Behavior { get; set; }

        /// <summary>
        /// When no value is set, this defaults to always, the first member.
        /// </summary>
        public Overwrite Overwrite { get; set; }
    }

    public class RegisterUserResponse
    {
        public RegisterStatus Status { get; set; }
    }

    public class SetProductLicenseVersionResponse
    {
        public ProductLicenseVersionStatus Status { get; set; }
    }

    public class ActivationLicenseResponse
    {
        public ActivationLicenseStatus Status { get; set; }

        public string Message { get; set; }
    }

    public class CheckActivationLicenseResponse
    {
        public CheckActivationLicenseStatus Status { get; set; }

        public string Message { get; set; }
    }
}
