/*
 * Declares a factory that supplies a DelegatingHandler for an HttpClient pipeline.
 */
using System.Net.Http;

namespace Cytemex.Analytics.Services.Common.Contracts
{
    public interface IDelegatingHandlerFactory
    {
        DelegatingHandler GetHandler();
    }
}
