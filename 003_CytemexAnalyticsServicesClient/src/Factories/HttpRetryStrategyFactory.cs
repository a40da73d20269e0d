/*
 * Maps a retry policy type to the Polly policy of the matching strategy class.
 */
using System.Net.Http;
using Cytemex.Analytics.Services.Client.Strategies.Resilience;
using Cytemex.Analytics.Services.Common.Contracts;
using Cytemex.Analytics.Services.Common.Strategies;
using Polly;

namespace Cytemex.Analytics.Services.Client.Factories
{
    public class HttpRetryStrategyFactory : IHttpRetryStrategyFactory
    {
        public IAsyncPolicy<HttpResponseMessage> GetAsyncRetryPolicy(HttpRetryPolicyType type = HttpRetryPolicyType.Default)
        {
            switch (type)
            {
                case HttpRetryPolicyType.RetryOnce:
                    return new HttpRetryOnceAsync().Strategy;

                case HttpRetryPolicyType.Default:
                // Default and any value not matched above both end here, so unknown enum values
                // still get a policy.
                default:
                    return new HttpRetryThreeTimesAsync().Strategy;
            }
        }
    }
}
