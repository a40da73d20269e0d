/*
 * Creates HttpClient instances and routes them through the configured web proxy when there is one.
 * With no proxy, it falls back to a default client.
 */
using System.Net.Http;
using Cytemex.Analytics.Services.Client.Validators;
using Cytemex.Analytics.Services.Common.Contracts;

namespace Cytemex.Analytics.Services.Client.Factories
{
    public class HttpClientFactory : IHttpClientFactory
    {
        private readonly IProxyFactory proxyFactory;

        public HttpClientFactory(IProxyFactory proxyFactory)
        {
            Guard.ArgumentNotNull(nameof(proxyFactory), proxyFactory);
            this.proxyFactory = proxyFactory;
        }

        public virtual HttpClient GetHttpClient()
        {
            var handler = this.CreateProxyHandler();

            // With disposeHandler true, disposing the client also disposes the proxy handler
            // created for it.
            return handler == null
                ? new HttpClient()
                : new HttpClient(handler, disposeHandler: true);
        }

        /// <summary>
        /// Returns null rather than a handler when the factory reports no proxy, and GetHttpClient
        /// depends on that to choose the default constructor.
        /// </summary>
        public HttpClientHandler CreateProxyHandler()
        {
            var proxy = this.proxyFactory.GetWebProxy();

            if (proxy == null)
            {
                return null;
            }

            return new HttpClientHandler
            {
                Proxy = proxy
            };
        }
    }
}
