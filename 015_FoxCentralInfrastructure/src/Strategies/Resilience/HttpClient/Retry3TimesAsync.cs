/*
 * Builds a Polly policy that retries transient HTTP failures (HttpRequestException, 5xx, 408) or
 * 429 responses three times.
 */
using Polly;
using Polly.Retry;
using System;
using System.Net;
using System.Net.Http;
using Polly.Extensions.Http;

namespace FoxCentral.Infrastructure.Strategies.Resilience.HttpClient
{
    public class Retry3TimesAsync : IHttpRetryStrategy
    {
        /// <summary>
        /// Waits are 2^n seconds plus 5–99 ms of jitter: about 2 s, then 4 s, then 8 s. Each read
        /// of the property builds a new policy.
        /// </summary>
        public AsyncRetryPolicy<HttpResponseMessage> Strategy =>
            HttpPolicyExtensions
                .HandleTransientHttpError()
                .OrResult(response => response.StatusCode.Equals(HttpStatusCode.TooManyRequests))
                .WaitAndRetryAsync(3,
                    retryAttempt => TimeSpan.FromSeconds(Math.Pow(2, retryAttempt)) + TimeSpan.FromMilliseconds(new Random().Next(5, 100)));
    }
}
