using Autofac;
using FoxCentral.Infrastructure.Authentication;
using FoxCentral.Infrastructure.Common.Wrappers;
using FoxCentral.Infrastructure.Providers;
using FoxCentral.Infrastructure.Repositories;
using FoxCentral.Infrastructure.Settings;
using FoxCentral.Web.Factories;
using Microsoft.Extensions.Configuration;

namespace FoxCentral.Web.Analytics
{
    /// <summary>
    /// Autofac module that register NAS client services.
    /// </summary>
    public class AnalyticsModule : Autofac.Module
    {
        private const string AnalyticsSectionName = "Analytics";

        /// <inheritdoc />
        protected override void Load(ContainerBuilder builder)
        {
            // Register module dependencies
            builder.RegisterModule<ProvidersModule>();
            builder.RegisterModule<RepositoryModule>();
            builder.RegisterModule<WrapperModule>();

            // Register Autofac configuration injection for analytics.
            builder.Register(context =>
            {
                IConfiguration configuration = context.Resolve<IConfiguration>();
                // Binds the "Analytics" section; Get returns null if the section is missing, which
                // fails later when AnalyticsService's constructor null-checks it.
                return configuration.GetSection(AnalyticsSectionName).Get<AnalyticsConfiguration>();
            }).As<AnalyticsConfiguration>();

            // Register analytics service.
            builder.RegisterType<AnalyticsService>().As<IAnalyticsService>();

            // Register analytics domain service.
            builder.RegisterType<FoxCentral.Infrastructure.Authentication.Domain>().As<IDomain>();

            // Register nas client factory.
            builder.RegisterType<AnalyticsServicesClientFactory>().As<IAnalyticsServicesClientFactory>();

            // Register analytics client.
            builder.RegisterType<AnalyticsClient>().As<IAnalyticsClient>();

            // Register Analytics client job.
            builder.RegisterType<FlushAnalyticsJob>().AsSelf();

            // Register Analytics client job schedule
            builder.Register(context =>
            {
                var analyticsConfiguration = context.Resolve<AnalyticsConfiguration>();

                var cronExpression = analyticsConfiguration.FlushCronSchedule;
                // A missing FlushCronSchedule reaches JobSchedule as null.
                return new JobSchedule(typeof(FlushAnalyticsJob), cronExpression);
            }).AsSelf();
        }
    }
}
