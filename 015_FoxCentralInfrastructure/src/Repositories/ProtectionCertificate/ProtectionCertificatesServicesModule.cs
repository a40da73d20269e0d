/*
 * An Autofac module that registers the protection-certificate management service under its
 * interface, using Autofac's default per-dependency lifetime.
 */
using Autofac;
using FoxCentral.Infrastructure.Services.ProtectionCertificates;

namespace FoxCentral.Infrastructure.Repositories.ProtectionCertificate;

public class ProtectionCertificatesServicesModule : Module
{
    protected override void Load(ContainerBuilder builder)
    {
        builder.RegisterType<ProtectionCertificateManagementService>()
            .As<IProtectionCertificateManagementService>();
    }
}
