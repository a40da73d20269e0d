/*
 * Deserialization target carrying an isolation Guid, its region and its public key, mapped from
 * camelCase JSON names.
 */
using System;
using Newtonsoft.Json;

namespace Cytemex.Analytics.Services.Common.DTOs.ApiClient
{
    public class IsolationIdInfo
    {
        [JsonProperty("isolationId")]
        public Guid IsolationId { get; set; }

        [JsonProperty("region")]
        public string Region { get; set; }

        [JsonProperty("publicKey")]
        public string PublicKey { get; set; }
    }
}
