namespace Cytemex.Analytics.Services.Client.Strategies.Resilience
{
    using System;
    using System.Net;
    using System.Net.Http;
    using Common.Contracts;
    using Polly;
    using Polly.Extensions.Http;

    /// <inheritdoc />
    public class HttpRetryThreeTimesAsync : IHttpRetryStrategy
    {
        /// <inheritdoc />
        public IAsyncPolicy<HttpResponseMessage> Strategy => HttpPolicyExtensions
            .HandleTransientHttpError()
            .OrResult(response => response.StatusCode == HttpStatusCode.TooManyRequests || (int)response.StatusCode > 499 && (int)response.StatusCode < 600)
            .WaitAndRetryAsync(3, retryAttempt => TimeSpan.FromSeconds(Math.Pow(2, retryAttempt))
                                                  + TimeSpan.FromMilliseconds(new Random().Next(5, 100)),
                               // A response that is retried past is never read, so it is released here.
                               (outcome, delay) => outcome.Result?.Dispose());
    }
}
