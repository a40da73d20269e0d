/*
 * Autofac module that pulls the infrastructure's feature modules into one container build. A host
 * registers this single module to get services, factories, database, settings, providers, clients,
 * mappers, validations, certificate repositories and retry strategies.
 */
using Autofac;
using FoxCentral.Infrastructure.Clients;
using FoxCentral.Infrastructure.DAL;
using FoxCentral.Infrastructure.Factories;
using FoxCentral.Infrastructure.Mappers;
using FoxCentral.Infrastructure.Providers;
using FoxCentral.Infrastructure.Repositories.ProtectionCertificate;
using FoxCentral.Infrastructure.Services;
using FoxCentral.Infrastructure.Settings;
using FoxCentral.Infrastructure.Validations;
using FoxCentral.Infrastructure.Strategies.Resilience;

namespace FoxCentral.Infrastructure
{
    public class InfrastructureModule : Module
    {
        /// <summary>
        /// Modules load in the listed order. If two of them register the same service, Autofac
        /// makes the later registration the default, so reordering can change which implementation
        /// resolves.
        /// </summary>
        protected override void Load(ContainerBuilder builder)
        {
            builder.RegisterModule<ServicesModule>();
            builder.RegisterModule<FactoryModule>();
            builder.RegisterModule<DatabaseModule>();
            builder.RegisterModule<SettingsModule>();
            builder.RegisterModule<ProvidersModule>();
            builder.RegisterModule<ClientModule>();
            builder.RegisterModule<MappersModule>();
            builder.RegisterModule<ValidationsModule>();
            builder.RegisterModule<ProtectionCertificatesRepositoriesModule>();
            builder.RegisterModule<ResilienceModule>();
        }
    }
}
