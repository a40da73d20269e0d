/*
 * Registration request body. Required.Always makes Json.NET throw when a field is missing or null
 * on read, or null on write. Four fields also carry the DataAnnotations Required, so Validator
 * rejects them before sending; ProductType has only the Json.NET check. License, a byte array, is
 * written as a Base64 string.
 */
using Newtonsoft.Json;

namespace Cytemex.Analytics.Services.Common.DTOs.ApiClient
{
    public class IsolationRequestModel
    {
        [JsonProperty("productType", Required = Required.Always)]
        public string ProductType { get; set; }

        [JsonProperty("license", Required = Required.Always)]
        [System.ComponentModel.DataAnnotations.Required]
        public byte[] License { get; set; }

        [JsonProperty("clientId", Required = Required.Always)]
        [System.ComponentModel.DataAnnotations.Required]
        public string ClientId { get; set; }

        [JsonProperty("publicKey", Required = Required.Always)]
        [System.ComponentModel.DataAnnotations.Required]
        public string PublicKey { get; set; }

        [JsonProperty("region", Required = Required.Always)]
        [System.ComponentModel.DataAnnotations.Required]
        public string Region { get; set; }
    }
}
