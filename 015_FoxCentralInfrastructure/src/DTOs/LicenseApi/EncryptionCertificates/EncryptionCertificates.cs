/*
 * Pairs one certificate named for key protection with a list named for key unprotection;
 * Newtonsoft.Json leaves either null when its field is absent.
 */
using Newtonsoft.Json;

namespace FoxCentral.Infrastructure.DTOs.LicenseApi.EncryptionCertificates;

public class EncryptionCertificates
{
    [JsonProperty("keyProtectCertificate")]
    public EncryptionCertificate KeyProtectCertificate { get; set; }

    [JsonProperty("keyUnprotectCertificates")]
    public List<EncryptionCertificate> KeyUnprotectCertificates { get; set; }
}
