/*
 * Carries a license key with SQL settings for two databases: server name, username and password,
 * plus separate connection strings for the web and keys databases. Two booleans,
 * useConnectionString and skipLicenseActivation, travel with these values. No validation
 * attributes are applied, so any field may arrive null.
 */
using System.Diagnostics.CodeAnalysis;
using Newtonsoft.Json;

namespace FoxCentral.Domain.Dtos;

[ExcludeFromCodeCoverage]
public class LicenseWithSqlConfigDto
{
    [JsonProperty("licenseKey")]
    public string LicenseKey { get; set; }

    [JsonProperty("skipLicenseActivation")]
    public bool SkipLicenseActivation { get; set; }

    [JsonProperty("useConnectionString")]
    public bool UseConnectionString { get; set; }

    [JsonProperty("username")]
    public string Username { get; set; }

    [JsonProperty("password")]
    public string Password { get; set; }

    [JsonProperty("serverName")]
    public string ServerName { get; set; }

    [JsonProperty("rpacWebConnectionString")]
    public string RpacWebConnectionString { get; set; }

    [JsonProperty("rpacKeysConnectionString")]
    public string RpacKeysConnectionString { get; set; }
}
