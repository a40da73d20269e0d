using Autofac;
using FoxCentral.Infrastructure;
using FoxCentral.Infrastructure.Authentication;
using FoxCentral.Infrastructure.Common;
using FoxCentral.Infrastructure.Common.Wrappers;
using FoxCentral.Infrastructure.Configuration;
using FoxCentral.Infrastructure.Repositories;
using FoxCentral.Web.Analytics;
using FoxCentral.Web.BackgroundServices;
using FoxCentral.Web.Configuration;
using FoxCentral.Web.Coordinators;
using FoxCentral.Web.Filters;
using FoxCentral.Web.Helpers;
using FoxCentral.Web.Mappers;
using FoxCentral.Web.Providers;
using FoxCentral.Web.Services;
using FoxCentral.Web.SignalR;
using FoxCentral.Web.StateManagement;

namespace FoxCentral.Web
{
    public class NoLicenseWebModule : Module
    {
        protected override void Load(ContainerBuilder builder)
        {
            builder.RegisterModule<CommonModule>();
            builder.RegisterModule<InfrastructureModule>();

            // This has to be a single instance because it's storing the state between each run of the background process that updates work statuses
            builder.RegisterType<WorkTracker>().As<IWorkTracker>().SingleInstance();

            // This has to be a single instance because it's storing the state that is shared amongst multiple clients
            builder.RegisterType<NoLicenseBotConnectionLookupService>().As<IBotConnectionLookupService>().SingleInstance();
            
            builder.RegisterModule<HelpersModule>();
            builder.RegisterModule<CoordinatorsModule>();
            builder.RegisterModule<MireNix.CsvReader.CsvReaderModule>();
            builder.RegisterModule<RepositoryModule>();
            builder.RegisterModule<AnalyticsModule>();
            
            // We do not need anything to send analytics data, so register a null client instead
            builder.RegisterType<NullAnalyticsClient>().As<IAnalyticsClient>();
            builder.RegisterModule<WrapperModule>();
            builder.RegisterModule<StateManagementModule>();
            builder.RegisterModule<ServiceModule>();
            builder.RegisterModule<MapperModule>();
            builder.RegisterModule<FiltersModule>();
            builder.RegisterModule<RpaProvidersModule>();
            builder.RegisterModule<AuthenticationModule>();
            
            builder.RegisterType<RpaCentralConfigurationProvider>().As<IPowershellConfigurationProvider>();
        }
    }
}
