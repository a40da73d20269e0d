using Autofac;
using MireNix.Infrastructure;
using MireNix.Infrastructure.Authentication;
using MireNix.Infrastructure.Common;
using MireNix.Infrastructure.Common.Wrappers;
using MireNix.Infrastructure.Configuration;
using MireNix.Infrastructure.Repositories;
using MireNix.Web.Analytics;
using MireNix.Web.BackgroundServices;
using MireNix.Web.Configuration;
using MireNix.Web.Filters;
using MireNix.Web.Helpers;
using MireNix.Web.Mappers;
using MireNix.Web.Providers;
using MireNix.Web.Services;
using MireNix.Web.SignalR;
using MireNix.Web.StateManagement;

namespace MireNix.Web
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
