/*
 * Declares the contracts for an update check request, carrying device, client address, product,
 * version and operating system, and for its response, carrying status, message, link and behavior.
 */
using System;
using valvivex.it.LiveUpdates.Commons.Behaviors;


namespace valvivex.it.LiveUpdates.Model
{
    public interface ICheck
    {
        string DeviceId { get; set; }

        string ClientIp { get; set; }

        string ProductCode { get; set; }

        string ProductVersion { get; set; }

        OS OperatingSystem { get; set; }
    }

    public interface ICheckResponse
    {
        CheckStatus Status { get; set; }

        string Message { get; set; }

        string Link { get; set; }

        string Behavior { get; set; }
    }
}
