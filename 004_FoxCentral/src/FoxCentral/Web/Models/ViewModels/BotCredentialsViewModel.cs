/*
 * JSON shape for a bot credential: id, name, username, password and extra fields, with lower
 * camel-case names fixed by JsonProperty.
 */
using Newtonsoft.Json;
using System.Collections.Generic;

namespace FoxCentral.Web.Models.ViewModels
{
    public class BotCredentialsViewModel
    {
        [JsonProperty("id")]
        public int Id { get; set; }

        [JsonProperty("name")]
        public string Name { get; set; }

        [JsonProperty("username")]
        public string Username { get; set; }

        [JsonProperty("password")]
        public string Password { get; set; }

        /// <summary>
        /// Starts as an empty list, so a new object serializes this as [] and a payload that omits
        /// the key still leaves a usable list.
        /// </summary>
        [JsonProperty("additionalFields")]
        public List<AdditionalFieldViewModel> AdditionalFields { get; set; } = new List<AdditionalFieldViewModel>();
    }
}
