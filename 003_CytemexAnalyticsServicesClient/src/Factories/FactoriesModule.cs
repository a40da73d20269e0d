/*
 * Registers the client's factory implementations with Ninject. No scope is given, so each
 * resolution creates a new instance.
 */
using Ninject.Modules;
using Cytemex.Analytics.Services.Common.Contracts;

namespace Cytemex.Analytics.Services.Client.Factories
{
    public class FactoriesModule : NinjectModule
    {
        public override void Load()
        {
            this.Bind<IHttpClientFactory>().To<HttpClientFactory>();
            this.Bind<IHttpRetryStrategyFactory>().To<HttpRetryStrategyFactory>();
            this.Bind<ISasTokenRetryStrategyFactory>().To<SasTokenRetryStrategyFactory>();
            this.Bind<IProxyFactory>().To<ProxyFactory>();
            this.Bind<IDelegatingHandlerFactory>().To<DelegatingHandlerFactory>();
        }
    }
}
