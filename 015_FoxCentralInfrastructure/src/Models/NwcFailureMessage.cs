/*
 * Maps a JSON object's "error" property to a nullable string via Newtonsoft.Json.
 */
using Newtonsoft.Json;

namespace FoxCentral.Infrastructure.Models
{
    public class NwcFailureMessage
    {
        [JsonProperty("error")]
        public string? Error { get; set; }
    }
}
