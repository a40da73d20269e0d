/*
 * Produces a delegating handler that applies the proxy from the injected proxy factory to the
 * inner HTTP handler.
 */
using System.Net.Http;
using Cytemex.Analytics.Services.Client.Handlers;
using Cytemex.Analytics.Services.Client.Validators;
using Cytemex.Analytics.Services.Common.Contracts;

namespace Cytemex.Analytics.Services.Client.Factories
{
    public class DelegatingHandlerFactory : IDelegatingHandlerFactory
    {
        private readonly IProxyFactory proxyFactory;

        public DelegatingHandlerFactory(IProxyFactory proxyFactory)
        {
            Guard.ArgumentNotNull(nameof(proxyFactory), proxyFactory);
            this.proxyFactory = proxyFactory;
        }

        public DelegatingHandler GetHandler()
        {
            // Each call builds a new handler and asks the factory for the proxy again. When the
            // proxy is null, the handler passes requests through unchanged.
            return new ProxyInjectionHandler(this.proxyFactory.GetWebProxy());
        }
    }
}
