/*
 * Autofac module that adds the mapper module's registrations and registers two provider types,
 * each as one shared instance per container.
 */
using Autofac;
using FoxCentral.Infrastructure.Mappers;

namespace FoxCentral.Infrastructure.Providers
{
    public class ProvidersModule : Module
    {
        protected override void Load(Autofac.ContainerBuilder builder)
        {
            // A container that loads only this module also gets the mapper registrations.
            builder.RegisterModule<MappersModule>();
            builder.RegisterType<LicenseAPIKeyProvider>()
                .As<ILicenseAPIKeyProvider>()
                .SingleInstance();

            // One registration with two services, so both interfaces resolve to the same single
            // instance and share its state.
            builder.RegisterType<ProductKeyMetadataManagerProvider>()
                .As<IProductKeyMetadataAccessor>()
                .As<IProductKeyMetadataManagerService>()
                .SingleInstance();
        }
    }
}
