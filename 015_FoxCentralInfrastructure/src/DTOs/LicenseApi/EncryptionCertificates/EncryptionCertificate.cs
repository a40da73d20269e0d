/*
 * Holds one certificate as a string under the JSON name encoded.
 */
using Newtonsoft.Json;

namespace FoxCentral.Infrastructure.DTOs.LicenseApi.EncryptionCertificates;

public class EncryptionCertificate
{
    [JsonProperty("encoded")]
    public string Encoded { get; set; }
}
