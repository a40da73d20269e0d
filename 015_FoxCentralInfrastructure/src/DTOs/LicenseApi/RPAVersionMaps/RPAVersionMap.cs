/*
 * Holds a target product, a target version and a target link string, bound by Newtonsoft.Json to
 * the licensing API's camel-case property names.
 */
using Newtonsoft.Json;

namespace FoxCentral.Infrastructure.DTOs.LicenseApi.RPAVersionMaps
{
    public class RPAVersionMap
    {
        [JsonProperty("targetProduct")]
        public string TargetProduct
        {
            get; set;
        }

        [JsonProperty("targetVersion")]
        public string TargetVersion
        {
            get; set;
        }

        [JsonProperty("targetLink")]
        public string TargetLink
        {
            get; set;
        }
    }
}
