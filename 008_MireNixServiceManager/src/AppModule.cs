/*
 * Registers the service manager's Autofac components: the configuration provider, the JSON, XML
 * and shortcut helpers, the certificate, process and verify services, the Windows service wrapper
 * and the step manager. Startup.ConfigureContainer adds this module after the populated service
 * collection.
 */
using Autofac;
using FoxCentral.Infrastructure.Common.Wrappers;
using FoxCentral.Infrastructure.Configuration;
using FoxCentral.Infrastructure.Services;
using MireNix.ServiceManager.Configuration;
using MireNix.ServiceManager.Helpers;
using MireNix.ServiceManager.Managers;
using MireNix.ServiceManager.Wrappers;
using IPowershellConfigurationProvider = FoxCentral.Infrastructure.Configuration.IPowershellConfigurationProvider;

namespace MireNix.ServiceManager;

public class AppModule : Module
{
    protected override void Load(ContainerBuilder builder)
    {
        // One provider type serves both interfaces; with Autofac's default per-dependency
        // lifetime, each resolution creates a new provider instance.
        builder.RegisterType<ServiceManagerConfigurationProvider>().As<IServiceManagerConfigurationProvider>()
            .As<IPowershellConfigurationProvider>();
        builder.RegisterType<JsonFileHelper>().As<IJsonFileHelper>();
        builder.RegisterType<XmlFileHelper>().As<IXmlFileHelper>();
        builder.RegisterType<ShortcutFileHelper>().As<IShortcutFileHelper>();
        builder.RegisterType<HttpsCertificateService>().As<IHttpsCertificateService>();
        builder.RegisterType<RpaServiceManager>().As<IServiceManager>();
        builder.RegisterType<ServiceControllerWrapper>().As<IServiceControllerWrapper>();
        builder.RegisterModule<WrapperModule>();
        builder.RegisterType<ProcessService>().As<IProcessService>();
        builder.RegisterType<VerifyServiceClientFactory>().As<IVerifyServiceClientFactory>();
        builder.RegisterType<ConfigurationStepManager>().As<IConfigurationStepManager>();

        // Unlike the other registrations here, RpaRestartApp is a singleton, so the one instance
        // Main resolves holds one ConfigurationStepManager, which builds its step list when
        // constructed.
        builder.RegisterType<RpaRestartApp>().SingleInstance();
    }
}
