/*
 * Token response whose three fields are all optional. Required.Default accepts a missing or null
 * field and leaves the property null. NullValueHandling.Ignore drops null properties when writing.
 * A partial response therefore still deserializes.
 */
using Newtonsoft.Json;

namespace Cytemex.Analytics.Services.Common.DTOs.ApiClient
{
    public class SasTokenResponse
    {
        [JsonProperty("storageSasToken", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public string StorageSasToken { get; set; }

        [JsonProperty("eventHubSasToken", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public string EventHubSasToken { get; set; }

        [JsonProperty("eventHubPublisherAddress", Required = Required.Default, NullValueHandling = NullValueHandling.Ignore)]
        public string EventHubPublisherAddress { get; set; }
    }
}
