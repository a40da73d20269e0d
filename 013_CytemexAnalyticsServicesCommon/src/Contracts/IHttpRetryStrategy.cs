/*
 * Exposes a Polly asynchronous policy that wraps calls returning HttpResponseMessage.
 */
using Polly;
using System.Net.Http;

namespace Cytemex.Analytics.Services.Common.Contracts
{
    public interface IHttpRetryStrategy
    {
        IAsyncPolicy<HttpResponseMessage> Strategy { get; }
    }
}
