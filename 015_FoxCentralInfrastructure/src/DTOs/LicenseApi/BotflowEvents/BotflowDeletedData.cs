/*
 * JSON payload reporting whether a botflow is deleted, identified by id, signature, machine and
 * domain.
 */
using Newtonsoft.Json;

namespace FoxCentral.Infrastructure.DTOs.LicenseApi.BotflowEvents;

public class BotflowDeletedData
{
    [JsonProperty("botflowId")]
    public int BotflowId { get; set; }

    [JsonProperty("machineName")]
    public string? MachineName { get; set; }

    [JsonProperty("domain")]
    public string? Domain { get; set; }

    [JsonProperty("botflowSignature")]
    public string? BotflowSignature { get; set; }

    /// <summary>
    /// If the field is absent, this stays false.
    /// </summary>
    [JsonProperty("deleted")]
    public bool Deleted { get; set; }
}
