/*
 * Builds a Polly policy that keeps retrying transient HTTP failures or 429 responses with no
 * attempt limit.
 */
using Polly;
using Polly.Retry;
using System;
using System.Net;
using System.Net.Http;
using Polly.Extensions.Http;

namespace FoxCentral.Infrastructure.Strategies.Resilience.HttpClient
{
    public class RetryForeverAsync : IHttpRetryStrategy
    {
        /// <summary>
        /// The delay doubles with each attempt, 2^n seconds plus 0–99 ms, so attempt 10 already
        /// waits 1024 s.
        /// </summary>
        public AsyncRetryPolicy<HttpResponseMessage> Strategy =>
            HttpPolicyExtensions
                .HandleTransientHttpError()
                .OrResult(response => response.StatusCode.Equals(HttpStatusCode.TooManyRequests))
                .WaitAndRetryForeverAsync(
                    retryAttempt => TimeSpan.FromSeconds(Math.Pow(2, retryAttempt)) + TimeSpan.FromMilliseconds(new Random().Next(0, 100)));
    }
}
