/*
 * Assigns bots to a job botflow, with the JSON keys botflowId and botIds, the latter a list of bot
 * ids.
 */
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using Newtonsoft.Json;

namespace FoxCentral.Domain.Dtos;

[ExcludeFromCodeCoverage]
public class UpdateJobBotflowBotDto
{
    [JsonProperty("botflowId")]
    public int JobBotflowId { get; set; }

    [JsonProperty("botIds")]
    public IEnumerable<int> BotIds { get; set; }
}
