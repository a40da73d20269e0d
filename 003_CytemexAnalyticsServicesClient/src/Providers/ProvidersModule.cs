/*
 * Registers the client's provider implementations with Ninject. The bindings have no scope, so
 * each resolution creates a new instance.
 */
using Ninject.Modules;
using Cytemex.Analytics.Services.Client.Providers.Keys;
using Cytemex.Analytics.Services.Common.Contracts;
using Cytemex.Analytics.Services.Common.Keys;

namespace Cytemex.Analytics.Services.Client.Providers
{
    public class ProvidersModule : NinjectModule
    {
        public override void Load()
        {
            this.Bind<IKeyProvider>().To<KeyProvider>();
            this.Bind<IAuthenticationSignatureProvider>().To<AuthenticationSignatureProvider>();
            this.Bind<IEventDataLocationProvider>().To<EventDataLocationProvider>();
            this.Bind<IRandomNumberProvider>().To<RandomNumberProvider>();
        }
    }
}
