/*
 * Describes a certificate for JSON output: thumbprint, subject alternative name, friendly name,
 * issuer, validity window, enhanced key usages and an overall validity flag. The type is excluded
 * from code coverage.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using Newtonsoft.Json;

namespace FoxCentral.Domain.Dtos;

[ExcludeFromCodeCoverage]
public class CertificateDto
{
    [JsonProperty("thumbprint")]
    public string Thumbprint { get; set; }

    [JsonProperty("subjectAlternativeName")]
    public string SubjectAlternativeName { get; set; }

    [JsonProperty("isValid")]
    public bool IsValid { get; set; }

    [JsonProperty("friendlyName")]
    public string FriendlyName { get; set; }

    [JsonProperty("validFrom")]
    public DateTime ValidFrom { get; set; }

    [JsonProperty("validTo")]
    public DateTime ValidTo { get; set; }

    [JsonProperty("issuer")]
    public string Issuer { get; set; }

    [JsonProperty("enhancedKeyUsage")]
    public List<string> EnhancedKeyUsage { get; set; }

    /// <summary>
    /// Starts as an empty list, so callers can add messages without a null check; EnhancedKeyUsage,
    /// in contrast, stays null until it is set.
    /// </summary>
    [JsonProperty("validationErrors")]
    public List<string> ValidationErrors { get; set; } = new();
}
