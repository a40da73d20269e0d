/*
 * Maps a retry policy type to a Polly async retry policy for HTTP responses. It builds one of the
 * retry strategy classes and returns its Strategy.
 */
using Polly.Retry;
using System.Net.Http;

namespace FoxCentral.Infrastructure.Strategies.Resilience.HttpClient
{
    public class PollyHttpRetryStrategyFactory : IHttpRetryStrategyFactory
    {
        public AsyncRetryPolicy<HttpResponseMessage> GetAsyncRetryPolicy(HttpRetryPolicyType type)
        {
            AsyncRetryPolicy<HttpResponseMessage> retryStrategy;

            switch (type)
            {
                case HttpRetryPolicyType.RetryForever:
                    {
                        retryStrategy = new RetryForeverAsync().Strategy;
                        break;
                    }

                case HttpRetryPolicyType.RetryOnce:
                    {
                        retryStrategy = new RetryOnceAsync().Strategy;
                        break;
                    }

                // Default and any unlisted enum value, including an integer cast outside the enum,
                // fall back to three retries with exponential backoff.
                case HttpRetryPolicyType.Default:
                default:
                    {
                        retryStrategy = new Retry3TimesAsync().Strategy;
                        break;
                    }
            }

            return retryStrategy;
        }
    }
}
