/*
 * Identifies a start event to remove from a job botflow, by botflow id, event type and event id.
 */
using System.Diagnostics.CodeAnalysis;
using Newtonsoft.Json;

namespace FoxCentral.Domain.Dtos;

[ExcludeFromCodeCoverage]
public class DeleteJobBotflowStartEventDto
{
    /// <summary>
    /// The JSON key is botflowId, not jobBotflowId, so clients must send that name.
    /// </summary>
    [JsonProperty("botflowId")]
    public int JobBotflowId { get; set; }

    [JsonProperty("startEventType")]
    public StartEventType StartEventType { get; set; }

    [JsonProperty("startEventId")]
    public int StartEventId { get; set; }
}
