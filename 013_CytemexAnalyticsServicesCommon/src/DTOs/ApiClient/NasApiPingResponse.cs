/*
 * Ping response that returns the request Guid under requestId.
 */
using System;
using Newtonsoft.Json;

namespace Cytemex.Analytics.Services.Common.DTOs.ApiClient
{
    public class NasApiPingResponse
    {
        [JsonProperty("requestId")]
        public Guid RequestId { get; set; }
    }
}
