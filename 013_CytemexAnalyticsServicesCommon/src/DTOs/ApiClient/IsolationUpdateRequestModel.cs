/*
 * Update request body: the same fields as registration minus region. Both DataAnnotations and
 * Newtonsoft.Json are imported, so the bare name Required binds to the attribute and the Json.NET
 * enum must be written in full. AllowEmptyStrings = false makes Validator also reject empty or
 * whitespace-only strings.
 */
using System.ComponentModel.DataAnnotations;
using Newtonsoft.Json;

namespace Cytemex.Analytics.Services.Common.DTOs.ApiClient
{
    public class IsolationUpdateRequestModel
    {
        [Required(AllowEmptyStrings = false)]
        [JsonProperty("productType", Required = Newtonsoft.Json.Required.Always)]
        public string ProductType { get; set; }

        [JsonProperty("license", Required = Newtonsoft.Json.Required.Always)]
        [Required]
        public byte[] License { get; set; }

        [Required(AllowEmptyStrings = false)]
        [JsonProperty("clientId", Required = Newtonsoft.Json.Required.Always)]
        public string ClientId { get; set; }

        [Required(AllowEmptyStrings = false)]
        [JsonProperty("publicKey", Required = Newtonsoft.Json.Required.Always)]
        public string PublicKey { get; set; }
    }
}
