/*
 * Read-only response pairing an isolation Guid with an access token string. With no parameterless
 * constructor, Json.NET fills the isolationId and accessToken fields through the constructor,
 * whose parameter names match them.
 */
using System;
using Newtonsoft.Json;

namespace Cytemex.Analytics.Services.Common.DTOs.ApiClient
{
    public class AccessTokenResponseModel
    {
        public AccessTokenResponseModel(Guid isolationId, string accessToken)
        {
            IsolationId = isolationId;
            AccessToken = accessToken;
        }

        [JsonProperty("isolationId")]
        public Guid IsolationId { get; }

        [JsonProperty("accessToken")]
        public string AccessToken { get; }
    }
}
