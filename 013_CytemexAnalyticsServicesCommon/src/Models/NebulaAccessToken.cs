/*
 * Immutable pair of an isolation Guid and an access token string. It has the same shape as
 * AccessTokenResponseModel but no JSON mapping.
 */
using System;

namespace Cytemex.Analytics.Services.Common.Models
{
    public class NebulaAccessToken
    {
        public NebulaAccessToken(Guid isolationId, string accessToken)
        {
            IsolationId = isolationId;
            AccessToken = accessToken;
        }

        public Guid IsolationId { get; }
        public string AccessToken { get; }
    }
}
