/*
 * Declares a parameterless factory returning a Polly AsyncRetryPolicy with no result type
 * attached.
 */
using Cytemex.Analytics.Services.Common.Strategies;
using Polly.Retry;
using System.Net.Http;

namespace Cytemex.Analytics.Services.Common.Contracts
{
    public interface ISasTokenRetryStrategyFactory
    {
        AsyncRetryPolicy GetAsyncRetryPolicy();
    }
}
