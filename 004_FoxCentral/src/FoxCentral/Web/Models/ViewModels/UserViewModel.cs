/*
 * Basic user record under camelCase JSON keys, with role and licensing model as domain enums;
 * UserName is written under the lower-case key "username".
 */
using FoxCentral.Domain;

using Newtonsoft.Json;

namespace FoxCentral.Web.Models.ViewModels
{
    public class UserViewModel
    {
        [JsonProperty("id")]
        public int Id { get; set; }

        [JsonProperty("username")]
        public string UserName { get; set; }

        [JsonProperty("enabled")]
        public bool Enabled { get; set; }

        [JsonProperty("role")]
        public UserRole Role { get; set; }

        [JsonProperty("licenseModel")]
        public LicensingModel LicenseModel { get; set; }
    }
}
