/*
 * JSON payload of run counts for one botflow on a machine and domain, kept as separate published
 * and unpublished totals.
 */
using Newtonsoft.Json;

namespace FoxCentral.Infrastructure.DTOs.LicenseApi.BotflowEvents;

public class BotflowRunData
{
    [JsonProperty("botflowId")]
    public int BotflowId { get; set; }

    [JsonProperty("botflowFileName")]
    public string? BotflowFileName { get; set; }

    [JsonProperty("publishedRuns")]
    public int PublishedRuns { get; set; }

    /// <summary>
    /// The JSON name has a capital P that the property lacks; the attribute maps one to the other.
    /// </summary>
    [JsonProperty("unPublishedRuns")]
    public int UnpublishedRuns { get; set; }

    [JsonProperty("machineName")]
    public string? MachineName { get; set; }

    [JsonProperty("domain")]
    public string? Domain { get; set; }

    [JsonProperty("published")]
    public bool Published { get; set; }

    [JsonProperty("botflowSignature")]
    public string? BotflowSignature { get; set; }
}
