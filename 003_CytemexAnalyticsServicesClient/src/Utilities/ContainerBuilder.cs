/*
 * Collects the Ninject modules for clients, factories, providers, services and validators. Create
 * builds a StandardKernel that loads their bindings. Each call returns a new kernel, but every
 * kernel gets the same module array.
 */
namespace Cytemex.Analytics.Services.Client.Utilities
{
    using Client.Clients;
    using Client.Factories;
    using Client.Providers;
    using Client.Services;
    using Client.Validators;
    using Ninject;
    using Ninject.Modules;

    internal class ContainerBuilder
    {
        public ContainerBuilder()
        {
            this.BaseModules = new INinjectModule[]
            {
                new ClientsModule(),
                new FactoriesModule(),
                new ProvidersModule(),
                new ServicesModule(),
                new ValidatorsModule()
            };
        }

        internal INinjectModule[] BaseModules { get; }

        public StandardKernel Create()
        {
            return new StandardKernel(this.BaseModules);
        }
    }
}
