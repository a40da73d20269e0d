/*
 * JSON payload that holds a single API key under the name apiKey.
 */
using Newtonsoft.Json;

namespace FoxCentral.Infrastructure.DTOs.LicenseApi.Authentication;

public class AuthenticationInfo
{
    [JsonProperty("apiKey")]
    public string? ApiKey { get; set; }
}
