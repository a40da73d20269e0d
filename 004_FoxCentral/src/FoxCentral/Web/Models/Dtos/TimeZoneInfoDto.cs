/*
 * Pairs a time zone id with its display name, as timeZoneId and displayName.
 */
using Newtonsoft.Json;

namespace FoxCentral.Web.Models.Dtos
{
    public class TimeZoneInfoDto
    {
        [JsonProperty("timeZoneId")]
        public string TimeZoneId { get; set; }

        [JsonProperty("displayName")]
        public string DisplayName { get; set; }
    }
}
