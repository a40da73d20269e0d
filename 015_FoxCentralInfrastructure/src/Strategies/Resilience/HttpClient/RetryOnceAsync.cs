/*
 * Builds a Polly policy that retries a transient HTTP failure or a 429 response exactly once,
 * immediately and with no delay.
 */
using Polly;
using Polly.Retry;
using System.Net;
using System.Net.Http;
using Polly.Extensions.Http;

namespace FoxCentral.Infrastructure.Strategies.Resilience.HttpClient
{
    public class RetryOnceAsync : IHttpRetryStrategy
    {
        public AsyncRetryPolicy<HttpResponseMessage> Strategy =>
            HttpPolicyExtensions
                .HandleTransientHttpError()
                .OrResult(response => response.StatusCode.Equals(HttpStatusCode.TooManyRequests))
                .RetryAsync();
    }
}
