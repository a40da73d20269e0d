/*
 * Carries a three-part version number of major, minor and revision, plus a product type, bound to
 * licensing API JSON through Newtonsoft.Json property names.
 */
using Newtonsoft.Json;

namespace FoxCentral.Infrastructure.DTOs.LicenseApi.VersionInformation
{
    public class ProductVersionUpdate
    {
        [JsonProperty("verMajor")]
        public int VerMajor
        {
            get; set;
        }

        [JsonProperty("verMinor")]
        public int VerMinor
        {
            get; set;
        }

        [JsonProperty("verRev")]
        public int VerRev
        {
            get; set;
        }

        [JsonProperty("productType")]
        public ProductType ProductType
        {
            get; set;
        }
    }
}
