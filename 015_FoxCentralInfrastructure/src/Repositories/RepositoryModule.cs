/*
 * Registers the registry-backed analytics configuration repository with Autofac under its
 * interface.
 */
using Autofac;

namespace FoxCentral.Infrastructure.Repositories;

public class RepositoryModule : Module
{
    protected override void Load(ContainerBuilder builder)
    {
        builder.RegisterType<AnalyticsConfigurationRepository>().As<IAnalyticsConfigurationRepository>();
    }
}
