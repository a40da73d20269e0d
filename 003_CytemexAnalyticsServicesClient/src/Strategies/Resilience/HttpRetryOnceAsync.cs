namespace Cytemex.Analytics.Services.Client.Strategies.Resilience
{
    using System.Net;
    using System.Net.Http;
    using Common.Contracts;
    using Polly;
    using Polly.Extensions.Http;

    /// <summary>
    /// The retry policy to use for http calls
    /// </summary>
    public class HttpRetryOnceAsync : IHttpRetryStrategy
    {
        /// <summary>
        /// Gets retry policy to use for http calls
        /// </summary>
        public IAsyncPolicy<HttpResponseMessage> Strategy => HttpPolicyExtensions
            .HandleTransientHttpError()
            .OrResult(response => response.StatusCode == HttpStatusCode.TooManyRequests)
            .RetryAsync();
    }
}
