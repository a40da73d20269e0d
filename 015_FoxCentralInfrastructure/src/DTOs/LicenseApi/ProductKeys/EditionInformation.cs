/*
 * Describes one product edition as read by Newtonsoft.Json from licensing API JSON, including the
 * edition's nested list of feature entries.
 */
using Newtonsoft.Json;
using System.Collections.Generic;

namespace FoxCentral.Infrastructure.DTOs.LicenseApi.ProductKeys
{
    public class EditionInformation
    {
        [JsonProperty("editionId")]
        public int EditionId { get; set; }

        [JsonProperty("productId")]
        public int ProductId { get; set; }

        [JsonProperty("publicName")]
        public string PublicName { get; set; }

        [JsonProperty("internalName")]
        public string InternalName { get; set; }

        [JsonProperty("internalDescription")]
        public string InternalDescription { get; set; }

        [JsonProperty("enabled")]
        public bool Enabled { get; set; }

        /// <summary>
        /// Newtonsoft.Json leaves this null when the JSON has no editionFeatures key, and the
        /// edition mapper enumerates it, so it needs to be set.
        /// </summary>
        [JsonProperty("editionFeatures")]
        public IList<EditionFeatureInformation> EditionFeatures { get; set; }
    }
}
