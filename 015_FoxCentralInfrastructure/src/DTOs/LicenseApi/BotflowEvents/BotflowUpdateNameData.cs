/*
 * JSON payload giving a botflow a name, identifying the botflow by id, signature, machine and
 * domain.
 */
using Newtonsoft.Json;

namespace FoxCentral.Infrastructure.DTOs.LicenseApi.BotflowEvents;

public class BotflowUpdateNameData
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
    /// Nullable, so an absent botflowName deserializes to null.
    /// </summary>
    [JsonProperty("botflowName")]
    public string? BotflowName { get; set; }
}
