/*
 * Basic user details for JSON: first and last name, email and username. An IsValid flag is stored
 * beside them and is not computed from the other fields.
 */
using Newtonsoft.Json;

namespace FoxCentral.Web.Models.Dtos
{
    public class UserInfoDto
    {
        [JsonProperty("firstName")]
        public string FirstName { get; set; }

        [JsonProperty("lastName")]
        public string LastName { get; set; }

        [JsonProperty("email")]
        public string Email { get; set; }

        [JsonProperty("username")]
        public string Username { get; set; }

        [JsonProperty("isValid")]
        public bool IsValid { get; set; }
    }
}
