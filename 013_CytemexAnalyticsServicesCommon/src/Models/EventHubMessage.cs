/*
 * Message body with one required fileLocation field; Json.NET throws if it is missing or null.
 */
using Newtonsoft.Json;

namespace Cytemex.Analytics.Services.Common.Models
{
    public class EventHubMessage
    {
        [JsonProperty("fileLocation", Required = Required.Always)]
        public string FileLocation { get; set; }
    }
}
