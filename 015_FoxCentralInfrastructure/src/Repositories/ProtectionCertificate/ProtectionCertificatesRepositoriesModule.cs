/*
 * Registers the certificate mappers and both key-protection certificate repositories with Autofac.
 * Each repository is registered under its own interface and also under the shared
 * IKeyProtectionCertificateRepository.
 */
using Autofac;
using FoxCentral.Infrastructure.Mappers;

namespace FoxCentral.Infrastructure.Repositories.ProtectionCertificate;

/// <summary>
/// Autofac module for registering keyprotectioncertificate repositories in the container
/// </summary>
public class ProtectionCertificatesRepositoriesModule : Module
{
    protected override void Load(ContainerBuilder builder)
    {
        builder.RegisterModule<MappersModule>();
        builder.RegisterType<LicensingServerKeyProtectionCertificateRepository>()
            .As<IRemoteKeyProtectionCertificateRepository>()
            .As<IKeyProtectionCertificateRepository>();
        // This registration comes last, so under Autofac's last-wins default a single resolve of
        // IKeyProtectionCertificateRepository yields the local store, while a collection resolve
        // yields both.
        builder.RegisterType<LocalStoreKeyProtectionCertificateRepository>()
            .As<ILocalKeyProtectionCertificateRepository>()
            .As<IKeyProtectionCertificateRepository>();
    }
}
