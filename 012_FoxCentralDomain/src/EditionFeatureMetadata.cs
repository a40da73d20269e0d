/*
 * Json.NET shape of one feature in an edition's metadata, mapping camelCase JSON names onto these
 * properties.
 */
using Newtonsoft.Json;

namespace FoxCentral.Domain
{
    public class EditionFeatureMetadata
    {
        [JsonProperty(PropertyName = "id")]
        public int Id { get; set; }

        [JsonProperty(PropertyName = "editionId")]
        public int EditionID { get; set; }

        [JsonProperty(PropertyName = "featureId")]
        public int FeatureID { get; set; }

        [JsonProperty(PropertyName = "featureValue")]
        public string FeatureValue { get; set; }

        /// <summary>
        /// This flag is non-nullable here, so a JSON object without this field deserializes to
        /// false.
        /// </summary>
        [JsonProperty(PropertyName = "featureOverridable")]
        public bool FeatureOverridable { get; set; }
    }
}
