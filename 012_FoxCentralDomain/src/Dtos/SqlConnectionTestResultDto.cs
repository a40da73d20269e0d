/*
 * Reports the result of testing connections to the web and keys databases, each with a success
 * flag and an error message string.
 */
using Newtonsoft.Json;

namespace FoxCentral.Domain.Dtos;

public class SqlConnectionTestResultDto
{
    [JsonProperty("rpacWebDBConnectionError")]
    public string RpacWebDBConnectionError { get; set; }

    [JsonProperty("rpacWebDBConnectionSuccess")]
    public bool RpacWebDBConnectionSuccess { get; set; }

    [JsonProperty("rpacKeysDBConnectionError")]
    public string RpacKeysDBConnectionError { get; set; }

    [JsonProperty("rpacKeysDBConnectionSuccess")]
    public bool RpacKeysDBConnectionSuccess { get; set; }
}
