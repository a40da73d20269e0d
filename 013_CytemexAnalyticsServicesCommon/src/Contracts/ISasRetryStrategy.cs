/*
 * Exposes a Polly AsyncRetryPolicy that, unlike IHttpRetryStrategy, is not typed to a result.
 */
using Polly.Retry;

namespace Cytemex.Analytics.Services.Common.Contracts
{
    public interface ISasRetryStrategy
    {
        AsyncRetryPolicy Strategy { get; }
    }
}
