/*
 * JSON snapshot of a botflow's whole state for syncing: identity, product key, file name,
 * location, published and deleted flags, and change dates.
 */
using Newtonsoft.Json;

namespace FoxCentral.Infrastructure.DTOs.LicenseApi.BotflowEvents;

public class BotflowSyncData
{
    [JsonProperty("botflowId")]
    public int BotflowId { get; set; }

    [JsonProperty("productKeyId")]
    public int ProductKeyId { get; set; }

    [JsonProperty("botflowFileName")]
    public string? BotflowFileName { get; set; }

    [JsonProperty("machineName")]
    public string? MachineName { get; set; }

    [JsonProperty("domain")]
    public string? Domain { get; set; }

    [JsonProperty("published")]
    public bool Published { get; set; }

    [JsonProperty("deleted")]
    public bool Deleted { get; set; }

    /// <summary>
    /// Nullable, so this can be absent, whereas a missing dateLastChanged leaves DateLastChanged at
    /// DateTime.MinValue.
    /// </summary>
    [JsonProperty("dateDeleted")]
    public DateTime? DateDeleted { get; set; }

    [JsonProperty("dateLastChanged")]
    public DateTime DateLastChanged { get; set; }

    [JsonProperty("botflowSignature")]
    public string? BotflowSignature { get; set; }
}
