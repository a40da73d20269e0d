/*
 * Carries one feature setting of a product edition as received from the licensing API, with
 * Newtonsoft.Json attributes binding each property to its camel-case JSON name.
 */
using Newtonsoft.Json;

namespace FoxCentral.Infrastructure.DTOs.LicenseApi.ProductKeys
{
    public class EditionFeatureInformation
    {
        [JsonProperty("id")]
        public int Id { get; set; }

        [JsonProperty("editionId")]
        public int EditionID { get; set; }

        [JsonProperty("featureId")]
        public int FeatureID { get; set; }

        [JsonProperty("featureValue")]
        public string FeatureValue { get; set; }

        [JsonProperty("featureOverridable")]
        public bool FeatureOverridable { get; set; }
    }
}
