/*
 * Json.NET shape of an edition: its ids, public and internal names, enabled flag and list of
 * feature entries, each mapped from camelCase JSON names.
 */
using Newtonsoft.Json;
using System.Collections.Generic;

namespace FoxCentral.Domain
{
    public class EditionMetadata
    {
        [JsonProperty(PropertyName = "editionId")]
        public int EditionId { get; set; }

        [JsonProperty(PropertyName = "productId")]
        public int ProductId { get; set; }

        [JsonProperty(PropertyName = "publicName")]
        public string PublicName { get; set; }

        [JsonProperty(PropertyName = "internalName")]
        public string InternalName { get; set; }

        [JsonProperty(PropertyName = "internalDescription")]
        public string InternalDescription { get; set; }

        [JsonProperty(PropertyName = "enabled")]
        public bool Enabled { get; set; }

        /// <summary>
        /// Stays null when the JSON has no editionFeatures field, since the property has no
        /// initializer.
        /// </summary>
        [JsonProperty(PropertyName = "editionFeatures")]
        public IList<EditionFeatureMetadata> EditionFeatures { get; set;}
    }
}
