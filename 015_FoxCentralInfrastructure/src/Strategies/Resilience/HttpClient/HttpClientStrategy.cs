/*
 * Contracts for Polly async retry policies on HTTP responses: one exposes a fixed policy, the
 * other builds one for a given policy type.
 */
using System.Net.Http;
using Microsoft.Extensions.Logging;
using Polly;
using Polly.Extensions.Http;
using Polly.Retry;

namespace FoxCentral.Infrastructure.Strategies.Resilience.HttpClient;

public interface IHttpRetryStrategy
{
    AsyncRetryPolicy<HttpResponseMessage> Strategy { get; }
}

public interface IHttpRetryStrategyFactory
{
    AsyncRetryPolicy<HttpResponseMessage> GetAsyncRetryPolicy(HttpRetryPolicyType type);
}
