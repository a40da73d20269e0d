/*
 * Maps a retry policy type to a Polly HTTP retry policy, as PollyHttpRetryStrategyFactory does.
 * Here, however, Default and unlisted values yield a single immediate retry instead of three
 * backed-off ones.
 */
using Polly.Retry;
using Polly;
using System.Net.Http;
using Polly.Extensions.Http;

namespace FoxCentral.Infrastructure.Strategies.Resilience.HttpClient
{
    public class StartupHttpRetryStrategyFactory : IHttpRetryStrategyFactory
    {
        public AsyncRetryPolicy<HttpResponseMessage> GetAsyncRetryPolicy(HttpRetryPolicyType type)
        {
            AsyncRetryPolicy<HttpResponseMessage> retryStrategy;

            switch (type)
            {
                case HttpRetryPolicyType.RetryOnce:
                    {
                        retryStrategy = new RetryOnceAsync().Strategy;
                        break;
                    }

                case HttpRetryPolicyType.RetryForever:
                    {
                        retryStrategy = new RetryForeverAsync().Strategy;
                        break;
                    }
                // Default shares RetryOnce's result, so only RetryForever waits between attempts
                // in this factory; an out-of-range enum value also lands here.
                case HttpRetryPolicyType.Default:
                default:
                    {
                        retryStrategy = new RetryOnceAsync().Strategy;
                        break;
                    }
            }

            return retryStrategy;
        }
    }
}
