/*
 * Carries user preferences as one string, with a nullable user id.
 */
using Newtonsoft.Json;

namespace FoxCentral.Web.Models.Dtos
{
    public class UpdateUserPrefsDto
    {
        [JsonProperty("userId")]
        public int? UserId { get; set; }

        [JsonProperty("userPrefs")]
        public string UserPrefs { get; set; }
    }
}
