/*
 * JSON payload carrying only a botflow's signature.
 */
using Newtonsoft.Json;

namespace FoxCentral.Infrastructure.DTOs.LicenseApi.BotflowEvents;

public class BotflowUpdateDeletedData
{
    [JsonProperty("botflowSignature")]
    public string? BotflowSignature { get; set; }
}
