/*
 * Request body with a product key and a version number, serialized by Newtonsoft.Json under the
 * names given.
 */
using Newtonsoft.Json;

namespace FoxCentral.Infrastructure.DTOs.LicenseApi.Authentication;

public class ApiKeyRequest
{
    [JsonProperty("productKey")]
    public string? ProductKey { get; set; }

    [JsonProperty("rPACVersionNumber")]
    public string? RPACVersionNumber { get; set; }
}
