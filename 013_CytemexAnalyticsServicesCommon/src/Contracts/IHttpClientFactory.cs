/*
 * Declares creation of an HttpClient and of an HttpClientHandler set up for a proxy.
 */
using System.Net.Http;

namespace Cytemex.Analytics.Services.Common.Contracts
{
    public interface IHttpClientFactory
    {
        HttpClient GetHttpClient();

        HttpClientHandler CreateProxyHandler();
    }
}
