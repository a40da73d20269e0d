/*
 * Declares selection of a Polly policy for HTTP calls by HttpRetryPolicyType. Callers that pass no
 * type get HttpRetryPolicyType.Default.
 */
using Cytemex.Analytics.Services.Common.Strategies;
using Polly;
using System.Net.Http;

namespace Cytemex.Analytics.Services.Common.Contracts
{
    public interface IHttpRetryStrategyFactory
    {
        IAsyncPolicy<HttpResponseMessage> GetAsyncRetryPolicy(HttpRetryPolicyType policyType = HttpRetryPolicyType.Default);
    }
}
