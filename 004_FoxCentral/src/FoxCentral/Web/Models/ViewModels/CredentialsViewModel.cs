/*
 * Credential record under camelCase JSON keys, holding name, description, username, password,
 * author and edit details, and a list of extra name and value fields. LastEditedDate is nullable,
 * while CreatedDate is not.
 */
using System;
using System.Collections.Generic;

using Newtonsoft.Json;

namespace FoxCentral.Web.Models.ViewModels
{
    public class CredentialsViewModel
    {
        [JsonProperty("id")]
        public int Id { get; set; }

        [JsonProperty("name")]
        public string Name { get; set; }

        [JsonProperty("description")]
        public string Description { get; set; }

        [JsonProperty("username")]
        public string Username { get; set; }

        [JsonProperty("password")]
        public string Password { get; set; }

        [JsonProperty("createdBy")]
        public string CreatedBy { get; set; }

        [JsonProperty("createdDate")]
        public DateTimeOffset CreatedDate { get; set; }

        [JsonProperty("editedBy")]
        public string EditedBy { get; set; }

        [JsonProperty("lastEditedDate")]
        public DateTimeOffset? LastEditedDate { get; set; }

        [JsonProperty("additionalFields")]
        public List<AdditionalFieldViewModel> AdditionalFields { get; set; } = new List<AdditionalFieldViewModel>();
    }
}
