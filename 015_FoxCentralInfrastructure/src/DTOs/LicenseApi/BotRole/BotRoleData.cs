/*
 * JSON shape of one bot's role record: it ties a bot id to a product key id, machine, domain and
 * user, with an integer role and timestamps.
 */
using Newtonsoft.Json;

namespace FoxCentral.Infrastructure.DTOs.LicenseApi.BotRole;

public class BotRoleData
{
    [JsonProperty("botId")]
    public int BotId { get; set; }

    [JsonProperty("name")]
    public string? Name { get; set; }

    [JsonProperty("productKeyId")]
    public int ProductKeyId { get; set; }

    [JsonProperty("machineName")]
    public string? MachineName { get; set; }

    [JsonProperty("domain")]
    public string? Domain { get; set; }

    [JsonProperty("username")]
    public string? Username { get; set; }

    [JsonProperty("botRole")]
    public int BotRole { get; set; }

    [JsonProperty("createdOn")]
    public DateTime CreatedOn { get; set; }

    /// <summary>
    /// Because this is nullable, an absent or null modifiedOn stays null, while an absent createdOn
    /// leaves CreatedOn at DateTime.MinValue.
    /// </summary>
    [JsonProperty("modifiedOn")]
    public DateTime? ModifiedOn { get; set; }
}
