/*
 * Registers the database and protection-certificate service modules, then registers four services
 * with Autofac, each shared within a lifetime scope.
 */
using Autofac;
using FoxCentral.Infrastructure.DAL;
using FoxCentral.Infrastructure.Repositories.ProtectionCertificate;
using FoxCentral.Infrastructure.Services.UserEvents;

namespace FoxCentral.Infrastructure.Services;

/// <summary>
/// This module registers all of the pertinant services to the IoC container
/// </summary>
public class ServicesModule : Module
{
    protected override void Load(ContainerBuilder builder)
    {
        builder.RegisterModule<DatabaseModule>();
        builder.RegisterModule<ProtectionCertificatesServicesModule>();

        // With InstancePerLifetimeScope, a scope gets one instance of this service, and every
        // component resolved in that scope shares it.
        builder.RegisterType<UserEventService>().As<IUserEventService>().InstancePerLifetimeScope();
        builder.RegisterType<EncryptedFileService>().As<IEncryptedFileService>().InstancePerLifetimeScope();
        builder.RegisterType<ProcessService>().As<IProcessService>().InstancePerLifetimeScope();
        builder.RegisterType<HttpsCertificateService>().As<IHttpsCertificateService>().InstancePerLifetimeScope();
    }
}
