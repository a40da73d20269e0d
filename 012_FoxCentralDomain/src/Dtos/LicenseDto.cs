/*
 * Carries a license key posted as JSON; the Required attribute makes validation reject a null or
 * empty key.
 */
using System.ComponentModel.DataAnnotations;
using System.Diagnostics.CodeAnalysis;
using Newtonsoft.Json;

namespace FoxCentral.Domain.Dtos;

[ExcludeFromCodeCoverage]
public class LicenseDto
{
    [Required]
    [JsonProperty("licenseKey")]
    public string LicenseKey { get; set; }
}
