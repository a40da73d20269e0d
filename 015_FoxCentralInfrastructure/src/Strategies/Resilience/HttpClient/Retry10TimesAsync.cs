/*
 * Builds a Polly policy that retries HTTP calls up to ten times when they fail transiently
 * (HttpRequestException, 5xx, 408) or return 429.
 */
using Polly;
using Polly.Retry;
using System;
using System.Net;
using System.Net.Http;
using Polly.Extensions.Http;

namespace FoxCentral.Infrastructure.Strategies.Resilience.HttpClient
{
    public class Retry10TimesAsync : IHttpRetryStrategy
    {
        /// <summary>
        /// Attempt n waits 2^n seconds plus 5–99 ms of jitter, so the waits run 2, 4 … 1024 s. Each
        /// read of the property builds a new policy.
        /// </summary>
        public AsyncRetryPolicy<HttpResponseMessage> Strategy =>
            HttpPolicyExtensions
                .HandleTransientHttpError()
                .OrResult(response => response.StatusCode.Equals(HttpStatusCode.TooManyRequests))
                .WaitAndRetryAsync(10,
                    retryAttempt => TimeSpan.FromSeconds(Math.Pow(2, retryAttempt)) + TimeSpan.FromMilliseconds(new Random().Next(5, 100)));
    }
}
