/*
 * JSON payload that pairs a botflow signature with its published flag.
 */
using Newtonsoft.Json;

namespace FoxCentral.Infrastructure.DTOs.LicenseApi.BotflowEvents;

public class BotflowPublishedData
{
    [JsonProperty("botflowSignature")]
    public string? BotflowSignature { get; set; }

    [JsonProperty("published")]
    public bool Published { get; set; }
}
