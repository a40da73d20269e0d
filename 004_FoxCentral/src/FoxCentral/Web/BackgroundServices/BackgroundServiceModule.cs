/*
 * Adds this area's background work to the Autofac container: several IHostedService
 * implementations, which the host starts and runs side by side, plus the Quartz scheduler and job
 * factory. The singleton work tracker is the one piece of state these registrations share.
 */
using Autofac;
using Microsoft.Extensions.Hosting;
using Quartz;
using Quartz.Impl;
using Quartz.Spi;
using FoxCentral.Web.Factories;

namespace FoxCentral.Web.BackgroundServices
{
    public class BackgroundServiceModule : Autofac.Module
    {
        protected override void Load(ContainerBuilder builder)
        {
            builder.RegisterType<JobInstantiatorService>().As<IHostedService>();
            builder.RegisterType<JobDispatcherService>().As<IHostedService>();
            builder.RegisterType<NwcCallbackRetryService>().As<IHostedService>();
            builder.RegisterType<SystemJobsHostedService>().As<IHostedService>();
            builder.RegisterType<BotStatusCheckService>().As<IHostedService>();

            // A single instance, so every service that resolves IWorkTracker reads and updates the
            // same tracker state.
            builder.RegisterType<WorkTracker>().As<IWorkTracker>().SingleInstance();

            builder.RegisterType<StdSchedulerFactory>().As<ISchedulerFactory>();
            builder.RegisterType<SingletonJobFactory>().As<IJobFactory>();

            builder.RegisterType<LicenseChangeDetector>().As<IHostedService>();


            builder.RegisterType<QueueDatasetInstancesService>().As<IHostedService>();
        }
    }
}
