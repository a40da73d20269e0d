/*
 * Database connection settings read from JSON. They hold a server name with a username and
 * password, two full connection strings, and a UseConnectionString flag beside them.
 */
using Newtonsoft.Json;

namespace FoxCentral.Web.Models.Dtos
{
    public class SqlConnectionDto
    {
        [JsonProperty("useConnectionString")]
        public bool UseConnectionString { get; set; }

        [JsonProperty("username")]
        public string Username { get; set; }

        [JsonProperty("password")]
        public string Password { get; set; }

        [JsonProperty("serverName")]
        public string ServerName { get; set; }

        [JsonProperty("rpacWebConnectionString")]
        public string RpacWebConnectionString { get; set; }

        [JsonProperty("rpacKeysConnectionString")]
        public string RpacKeysConnectionString { get; set; }
    }
}
