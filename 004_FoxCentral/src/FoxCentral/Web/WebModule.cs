/*
 * Registers the web layer's modules with Autofac: seventeen modules for areas such as
 * infrastructure, system jobs, state management, SignalR, repositories and authentication. It then
 * maps RpaCentralConfigurationProvider to IPowershellConfigurationProvider. Building a container
 * from this module pulls in everything those modules register, including the scheduled system jobs
 * and their schedules.
 */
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
using FoxCentral.Web.SystemJobs;

namespace FoxCentral.Web;

public class WebModule : Module
{
    protected override void Load(ContainerBuilder builder)
    {
        builder.RegisterModule<MireNix.CsvReader.CsvReaderModule>();
        builder.RegisterModule<CommonModule>();
        builder.RegisterModule<InfrastructureModule>();
        builder.RegisterModule<SystemJobsModule>();
        builder.RegisterModule<AnalyticsModule>();
        builder.RegisterModule<BackgroundServiceModule>();
        builder.RegisterModule<HelpersModule>();
        builder.RegisterModule<CoordinatorsModule>();
        builder.RegisterModule<StateManagementModule>();
        builder.RegisterModule<SignalRModule>();
        builder.RegisterModule<FiltersModule>();
        builder.RegisterModule<ServiceModule>();
        builder.RegisterModule<MapperModule>();
        builder.RegisterModule<RepositoryModule>();
        builder.RegisterModule<WrapperModule>();
        builder.RegisterModule<RpaProvidersModule>();
        builder.RegisterModule<AuthenticationModule>();

        // This registration comes after every module above. Autofac treats the last registration
        // for a service as its default, so this one wins over any IPowershellConfigurationProvider
        // those modules register.
        builder.RegisterType<RpaCentralConfigurationProvider>().As<IPowershellConfigurationProvider>();
    }
}
