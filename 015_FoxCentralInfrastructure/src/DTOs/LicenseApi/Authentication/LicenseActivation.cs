/*
 * JSON payload naming a machine and its domain; either may be null.
 */
using Newtonsoft.Json;

namespace FoxCentral.Infrastructure.DTOs.LicenseApi.Authentication;

public class LicenseActivation
{
    [JsonProperty("domain")]
    public string? Domain { get; set; }

    [JsonProperty("machineName")]
    public string? MachineName { get; set; }
}
